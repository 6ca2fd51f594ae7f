Imports System.Web
Imports System.Web.UI.WebControls
Imports Scheduler
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
    Private webuser As String
    Public Const PAGE_NAME As String = "default"


    Private Sub RegisterPost(ByRef state As StateObject, ByVal querystring As String)
        Dim needsUserInfo As Boolean
        Dim parts = HttpUtility.ParseQueryString(querystring)


        Select Case parts("action")
            Case "createwebuser"
                webuser = parts("myhsuser")
                Dim webpass As String = parts("myhspass")
                Dim webpasscheck As String = parts("myhspassconfirm")

                If Convert.ToBoolean(parts("chk_havemyhs")) Then
                    Dim myhs_result = clsRegister.DoRegisterInternet(Scheduler.mdlComm.eHSJSON_Action.gethsioplugindata, "", "", "", "", "", "", "", "", "", 0, False, webuser, webpass, Nothing)
                    If myhs_result = clsRegister.ProcessRegResponse.WrongUserPass Then
                        Me.pageCommands.Add("popwarningmessage", "The MyHS user you entered either does not exist or the credentials are incorrect.")
                        Me.pageCommands.Add("data", "step3")
                        Exit Sub
                    End If
                Else
                    If webpass <> webpasscheck Then
                        Me.pageCommands.Add("popwarningmessage", "User passwords Do Not match!")
                        Me.pageCommands.Add("data", "step3")
                        Exit Sub
                    Else
                        Try
                            Dim myhs_result = clsRegister.DoRegisterInternet(Scheduler.mdlComm.eHSJSON_Action.createmyhsuser, "", clsRegister.GetLicenseID("valbedex"), clsRegister.GetRegPassword("valbedex"), "", "", "", "", "", "", 0, False, webuser, webpass, Nothing)
                            If myhs_result = clsRegister.ProcessRegResponse.WrongUserPass Then
                                Me.pageCommands.Add("popwarningmessage", "Error creating MyHS account: " & clsRegister.LastErrorString)
                                Me.pageCommands.Add("data", "step3")
                                Exit Sub
                            Else
                                Me.pageCommands.Add("popmessage", clsRegister.LastErrorString)
                            End If
                        Catch ex As Exception
                            Me.pageCommands.Add("popwarningmessage", "Error creating MyHS account!")
                            Me.pageCommands.Add("data", "step3")
                            Return
                        End Try
                    End If
                End If

                If Not Global_Utils.StringIsNullOrEmpty(webuser) And Not Global_Utils.StringIsNullOrEmpty(webpass) Then
                    Dim newuser As New Scheduler.Users
                    newuser.username = webuser
                    newuser.password = webpass
                    If CheckUserOnlyExists(Web_UI_BootstrapDefault.PAGE_NAME) Then
                        newuser.Rights = 6
                    Else
                        newuser.Rights = 2
                    End If

                    Try
                        Scheduler.Global_Lists.UserList.Remove("Default")
                        Scheduler.Global_Lists.UserList.Remove(Web_UI_BootstrapDefault.PAGE_NAME)
                        Scheduler.Global_Lists.UserList.Remove(newuser.username)
                        AddUser(newuser)
                        speakeruser = webuser
                        speakerpass = webpass

                        SettingsManager.setVar("Settings", "speakeruser", speakeruser, True, "")
                        SettingsManager.setVar("Settings", "speakerpass", speakerpass, True, "")

                        Me.divToUpdate.Add("step4-summary-txt-4-1", "Default web user added/changed to your MyHS user")
                        Me.divToUpdate.Add("step4-summary-txt-4-2", "<b>License ID</b><br>" & clsRegister.GetLicenseID("valbedex") & "<br><b>MyHS Account Created/Used</b><br>" & HttpUtility.HtmlEncode(webuser))
                    Catch ex As Exception
                        Me.pageCommands.Add("popwarningmessage", "Error adding web user: " + ex.Message)
                        Me.pageCommands.Add("data", "step3")
                        Exit Sub
                    End Try
                Else
                    Me.pageCommands.Add("popwarningmessage", "Username or Password formatted incorrectly")
                    Me.pageCommands.Add("data", "step3")
                    Exit Sub
                End If

                Me.pageCommands.Add("data", "step4")

            Case "registeruserinfo"
                Dim _first = parts("firstname")
                Dim _last = parts("lastname")
                Dim _email = parts("email")
                Dim queue = parts("notify")
                If queue = "on" Then
                    queue = "yes"
                Else
                    queue = "no"
                End If
                If _email <> "" Then
                    clsRegister.RegisterUserInfo("valbedex", "", _first, _last, "", "", "", _email, "", "", "", "", "", queue, clsRegister.GetRegPassword("valbedex"), clsRegister.GetLicenseID("valbedex").ToString())
                    Select Case clsRegister.UserInfoRegistrationStatusText.Trim
                        Case "100"
                            Me.divToUpdate.Add("step2-summary-txt", "Registration successful")
                        Case "103"
                            Me.divToUpdate.Add("step2-summary-txt", "Could not register user information, already registered, send an email to support@vendor.example to change your information")
                        Case "101"
                            Me.divToUpdate.Add("step2-summary-txt", "Could not register user information, missing license ID, please restart the application and re-enter your licnese information.")
                        Case Else
                            Me.divToUpdate.Add("step2-summary-txt", "Could not register user information, error code: " & clsRegister.UserInfoRegistrationStatusText)
                    End Select
                    Me.pageCommands.Add("data", "step3")
                Else
                    Me.pageCommands.Add("popwarningmessage", "An email address is required!")
                    Me.pageCommands.Add("data", "step2")

                End If
            Case "register"
                Try
                    Dim licenseid = parts("licenseid")
                    Dim licensepass = parts("password")

                    Dim upfromlicenseid = parts("upfromlicenseid")
                    Dim upfrompass = parts("upfrompassword")

                    Dim oldhs3licenseid = parts("hs3oldlicenseid")
                    Dim oldhs3pass = parts("hs3oldpassword")

                    Dim plugname = parts("plugname")
                    Dim instance = parts("plugid")

                    If Global_Utils.StringIsNullOrEmpty(instance) Then
                        instance = ""
                    End If

                    If Not Global_Utils.StringIsNullOrEmpty(plugname) Then
                        If Not Global_Utils.StringIsNullOrEmpty(licenseid) And Not Global_Utils.StringIsNullOrEmpty(licensepass) Then
                            Dim PI As Scheduler.Classes.clsPlugInfo = Nothing

                            For x As Integer = 0 To (gHSPI.TifList.Count - 1)
                                PI = gHSPI.TifList.GetByIndex(x)
                                If PI.PluginName.ToLower = plugname.ToLower Then
                                    Dim pkey As String = instance
                                    If pkey = "" Then pkey = plugname

                                    Dim RegResult As clsRegister.ProcessRegResponse
                                    RegResult = clsRegister.DoRegisterInternet(Scheduler.mdlComm.eHSJSON_Action.register, pkey, licenseid, licensepass, PI.PlugVersion, "", "", "", "", instance, PI.AccessLevel, needsUserInfo, "", "", Nothing)

                                    Dim RegStatus As Enums.REGISTRATION_MODES = clsRegister.GetRegistrationStatus(PI.PluginName, False, False, PI.HSOwned, instance)
                                    If Not RegStatus = Enums.REGISTRATION_MODES.REGISTERED And Not RegStatus = Enums.REGISTRATION_MODES.TRIAL Then
                                        If RegResult = clsRegister.ProcessRegResponse.Upgraded Or RegResult = clsRegister.ProcessRegResponse.UpgradedLF Then
                                            'this is an upgrade and it says so correctly
                                            divToUpdate.Add("step1-summary-txt", "You are registering an upgrade license, please enter the license ID of the license you are trying to upgrade")
                                            pageCommands.Add("data", "step1")

                                        Else
                                            divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                            pageCommands.Add("data", "step1")
                                        End If
                                    Else
                                        If RegResult = clsRegister.ProcessRegResponse.WrongUserPass Then
                                            divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                            pageCommands.Add("data", "step1")
                                        Else
                                            divToUpdate.Add("trial_message", "")
                                            pageCommands.Add("data", "step2")
                                        End If

                                    End If
                                    Exit For

                                End If
                            Next
                        Else
                            divToUpdate.Add("errormessage", "Unable to register, check license and password")

                        End If
                    Else

                        If Not Global_Utils.StringIsNullOrEmpty(licenseid) And Not Global_Utils.StringIsNullOrEmpty(licensepass) Then
                            If IsNumeric(licenseid) Then
                                Dim regresult = clsRegister.DoRegisterInternet(Scheduler.mdlComm.eHSJSON_Action.register, "valbedex", licenseid, licensepass, "", "", "", "", "", "", 0, needsUserInfo, "", "", Nothing)
                                Dim reg_status As Enums.REGISTRATION_MODES = clsRegister.GetRegistrationStatus("valbedex", False, False, False, "")
                                If (regresult = clsRegister.ProcessRegResponse.SuccessAndNeedsUserInfo And reg_status = Enums.REGISTRATION_MODES.REGISTERED) Or regresult = clsRegister.ProcessRegResponse.Upgraded Or regresult = clsRegister.ProcessRegResponse.UpgradedLF Then
                                    If gMyHomeSeerEnabled Then
                                        gPISC_Ref.MyHSStartStop(False, False)
                                        System.Threading.Thread.Sleep(1000)
                                        gPISC_Ref.MyHSStartStop(True, False)

                                    End If

                                    If needsUserInfo Then
                                        Me.divToUpdate.Add("step1-summary-txt", "Registration Successful")
                                        Me.pageCommands.Add("data", "step2")
                                    Else
                                        Me.divToUpdate.Add("step1-summary-txt", "Registration Successful")
                                        Me.pageCommands.Add("data", "step3")
                                    End If

                                ElseIf reg_status = Enums.REGISTRATION_MODES.TRIAL Then
                                    Me.pageCommands.Add("data", "step3")
                                Else
                                    Me.pageCommands.Add("data", "step1")
                                    Me.divToUpdate.Add("step1-summary-txt", "Registration failed: " & clsRegister.LastErrorString)
                                End If
                            Else
                                clsRegister.LastErrorString = "License ID is invalid"
                                Me.divToUpdate.Add("step1-summary-txt", "License ID or Password are not in the correct format.")
                                Me.pageCommands.Add("data", "step1")

                            End If
                        Else
                            Me.divToUpdate.Add("step2-summary-txt", "License ID or Password are not in the correct format.")
                            Me.pageCommands.Add("data", "step1")

                        End If
                    End If


                Catch ex As Exception
                    Me.pageCommands.Add("popwarningmessage", "Unknown registration error: " + ex.Message + " Error Message: " + clsRegister.LastErrorString)
                End Try

            Case Else
                Exit Sub
        End Select


    End Sub

End Class
End Namespace
