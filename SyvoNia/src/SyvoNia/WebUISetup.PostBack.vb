#Region "Imports"
Imports System.Text
Imports System.Threading
Imports System.Web
Imports Scheduler
Imports Scheduler.clsJQuery
Imports Scheduler.Classes
Imports HomeSeerAPI

#End Region

Namespace SyvoNia
Partial Friend Class WebUISetup
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Public Overrides Function postBackProc(ByRef state As Scheduler.StateObject, ByVal Data As String) As String

        Dim parts As System.Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data, System.Text.Encoding.UTF8)

        If parts("uploadfile") IsNot Nothing AndAlso parts("uploadfile") = "true" Then
            Dim infile As String = parts("upload_config_Temp_File")
            Dim origFile As String = parts("upload_config_Original_File")
            Try
                IO.Directory.Delete(FixPath(gExePath & "\RestoreConfig"), True)
            Catch ex As Exception

            End Try
            Try
                IO.Directory.CreateDirectory(FixPath(gExePath & "\RestoreConfig"))
            Catch ex As Exception

            End Try
            Try
                origFile = IO.Path.GetFileName(origFile)
                If Not Web_UI_BootstrapDefault.PathIsUnderFolder(FixPath(gExePath & "\Temp\"), infile) Then Throw New ArgumentException("Invalid file name.")
                IO.File.Copy(infile, FixPath(gExePath & "\RestoreConfig\" & origFile), True)
            Catch ex As Exception
                WriteMon("Error", "Copying restore file to its destination: " & ex.Message)
                Return "{""error"":""There was an error copying the download file, see log.""}"
            End Try
            Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\" & origFile))
            Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\Data.zip"), FixPath(gExePath & "\RestoreConfig\Data"))
            Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\Config.zip"), FixPath(gExePath & "\RestoreConfig\Config"))
            Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\scripts.zip"), FixPath(gExePath & "\RestoreConfig\scripts"))
            Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\html.zip"), FixPath(gExePath & "\RestoreConfig\html"))
            IO.File.Delete(FixPath(gExePath & "\RestoreConfig\Data.zip"))
            IO.File.Delete(FixPath(gExePath & "\RestoreConfig\Config.zip"))
            IO.File.Delete(FixPath(gExePath & "\RestoreConfig\scripts.zip"))
            IO.File.Delete(FixPath(gExePath & "\RestoreConfig\html.zip"))
            IO.File.Delete(FixPath(gExePath & "\RestoreConfig\" & origFile))

            upload_complete = True
            Return "{""success"":""true""}"
        End If

        If parts("setuptabs") IsNot Nothing Then
            divToUpdate.Add(parts("setuptabs"), BuildTab(parts("setuptabs").Replace("12345", " ")))
        End If

        Dim i As Integer

        If parts(i) IsNot Nothing Then
            If parts("action") = "update" Then
                If upload_complete Then
                    upload_complete = False
                    pageCommands.Add("popmessage", "Restore completed. System needs to be restarted before the new configuration will take affect.")
                End If
                Return MyBase.postBackProc(state, Data)
            End If

            If parts("registerhs3") = "Submit" Then
                Dim stb As StringBuilder = New StringBuilder
                stb.Append(FormStart("register", "controlform", "post"))
                stb.Append("<input name='action' value='registeronline' type='hidden'>")
                stb.Append("<input name='item' value='hs3' type='hidden'>")
                stb.Append(FormTextBox("License ID:", "licid", "", 20))
                stb.Append("<br>")
                stb.Append(FormTextBox("Password:", "password", "", 20))
                stb.Append("<br>")
                Dim jqb As New Scheduler.clsJQuery.jqButton("buy", "Purchase", PageName, True)
                jqb.url = "https://shop.vendor.example/collections/home-control-software"
                jqb.urlNewWindow = True
                stb.Append("<br><div style='text-align:center; width:100%'>" & jqb.Build & "</div>")
                stb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Registration Information", "Submit", -1, -1, False, False, True))
                stb.Append(FormEnd)
                divToUpdate.Add("dyndialog", stb.ToString)
                pageCommands.Add("opendialog", "dyndialog")
            End If

            If parts("registerhsphone") = "Submit" Then
                Dim stb As StringBuilder = New StringBuilder
                stb.Append(FormStart("register", "controlform", "post"))
                stb.Append("<input name='action' value='registeronline' type='hidden'>")
                stb.Append("<input name='item' value='hsphone' type='hidden'>")
                stb.Append(FormTextBox("License ID:", "licid", "", 20))
                stb.Append("<br>")
                stb.Append(FormTextBox("Password:", "password", "", 20))
                stb.Append("<br>")
                stb.Append("<br><div style='text-align:center; width:100%'><a href='https://shop.vendor.example/collections/plug-ins' TARGET='_blank'>Purchase</a></div>")
                stb.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Registration Information", "Submit"))
                stb.Append(FormEnd)
                divToUpdate.Add("dyndialog", stb.ToString)
                pageCommands.Add("opendialog", "dyndialog")
            End If

            If parts("configname") IsNot Nothing Then
                Dim fname As String = parts("configname")
                If fname <> "" Then
                    If Not fname.ToLower.EndsWith(".hsd") Then fname &= ".hsd"
                    fname = FixPath(gExePath & "\Data\" & IO.Path.GetFileName(fname))
                    SettingsManager.setVar("Settings", "gConfigFilename", IO.Path.GetFileName(fname), True)
                    gConfigFilename = fname
                    DV_Request(Classes.DeviceList_Request.All, "")
                    EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
                    HSDB.LoadConfig(gConfigFilename, False)
                    pageCommands.Add("newpage", "/setup")
                End If
            End If

            If parts("renameconfigname") IsNot Nothing Then
                Dim fname As String = parts("renameconfigname")
                If Not fname.ToLower.EndsWith(".hsd") Then fname &= ".hsd"
                fname = IO.Path.GetFileName(fname)
                Dim oldfile = IO.Path.GetFileName(gConfigFilename)
                Dim oldpath = gConfigFilename
                gConfigFilename = gConfigFilename.Replace(oldfile, fname)
                Try
                    IO.File.Move(oldpath, gConfigFilename)
                Catch ex As Exception
                    gConfigFilename = oldpath
                    WriteMon("Error", "Unable to rename configuration file: " & ex.Message)
                End Try
                SettingsManager.setVar("Settings", "gConfigFilename", IO.Path.GetFileName(gConfigFilename), True)
                pageCommands.Add("newpage", "/setup")
            End If

            If parts("id") = "new_config" Then
                Dim stb As StringBuilder = New StringBuilder
                stb.Append(FormStart("newconfig", "controlform", "post"))
                stb.Append("Enter the name of a new configuration to create:<br><br>")
                Dim txtConfigName As New clsJQuery.jqTextBox("configname", "text", "", PAGE_NAME, 40, True) With {.editable = True}
                stb.Append(txtConfigName.Build)
                stb.Append(clsJQuery.AddDialog("dyndialog", "", 2, True, PageName, "", "New Configuration", "Submit"))
                stb.Append(FormEnd)
                divToUpdate.Add("dyndialog", stb.ToString)
                pageCommands.Add("opendialog", "dyndialog")
            End If

            If parts("id") = "backup_config" Then
                Try
                    IO.Directory.CreateDirectory(FixPath(gExePath & "\ConfigBackup"))
                Catch ex As Exception

                End Try
                Try
                    Dim allfiles() As String = IO.Directory.GetFiles(FixPath(gExePath & "\html"), sOEMProduct & "Backup*")
                    For z = 0 To allfiles.Length - 1
                        IO.File.Delete(allfiles(z))
                    Next
                Catch ex As Exception

                End Try
                Try
                    gPauseSystem = True

                    If IO.File.Exists(FixPath(gExePath & "\ConfigBackup\Data.zip")) Then
                        Try
                            IO.File.Delete(FixPath(gExePath & "\ConfigBackup\Data.zip"))
                        Catch ex As Exception

                        End Try
                    End If

                    If IO.File.Exists(FixPath(gExePath & "\ConfigBackup\Config.zip")) Then
                        Try
                            IO.File.Delete(FixPath(gExePath & "\ConfigBackup\Config.zip"))
                        Catch ex As Exception

                        End Try
                    End If

                    If IO.File.Exists(FixPath(gExePath & "\ConfigBackup\scripts.zip")) Then
                        Try
                            IO.File.Delete(FixPath(gExePath & "\ConfigBackup\scripts.zip"))
                        Catch ex As Exception

                        End Try
                    End If

                    hsiface.ZipEx(FixPath(gExePath & "\Data"), FixPath(gExePath & "\ConfigBackup\Data.zip"), 4, "", True, False)
                    hsiface.ZipEx(FixPath(gExePath & "\Config"), FixPath(gExePath & "\ConfigBackup\Config.zip"), 4, "", True, False)
                    hsiface.ZipEx(FixPath(gExePath & "\scripts"), FixPath(gExePath & "\ConfigBackup\scripts.zip"), 4, "", True, False)
                    hsiface.ZipEx(FixPath(gExePath & "\html"), FixPath(gExePath & "\ConfigBackup\html.zip"), 4, "", True, False)

                    Dim outfn As String = sOEMProduct & "Backup_" & Date.Now.Month.ToString & "_" & Date.Now.Day.ToString & "_" & Date.Now.Year.ToString & "-" & Date.Now.Hour.ToString & "_" & Date.Now.Minute.ToString & ".zip"

                    hsiface.ZipEx(FixPath(gExePath & "\ConfigBackup"), FixPath(gExePath & "\html\" & outfn), 0, "", True, False)

                    pageCommands.Add("newpage", outfn)

                    gPauseSystem = False
                Catch ex As Exception
                    gPauseSystem = False
                    WriteMon("Error", "Executing backup: " & ex.Message)
                End Try
            End If

            If parts("id") = "rename_config" Then
                Dim stb As StringBuilder = New StringBuilder
                stb.Append(FormStart("renameconfig", "controlform", "post"))
                stb.Append("Enter a new name for this configuration:<br><br>")
                Dim txtConfigName As New clsJQuery.jqTextBox("renameconfigname", "text", "", PAGE_NAME, 40, True) With {.editable = True}
                stb.Append(txtConfigName.Build)
                stb.Append(clsJQuery.AddDialog("dyndialog", "", 2, True, PageName, "", "Rename Configuration", "Submit"))
                stb.Append(FormEnd)
                divToUpdate.Add("dyndialog", stb.ToString)
                pageCommands.Add("opendialog", "dyndialog")
            End If

            If parts("id") = "addnewlogcolor" Then
                Dim newfilter As String = parts("newfilter")
                Dim newcolorstyle As String = parts("newcolorstyle")
                Dim newcolorpicker As String = parts("newcolorpicker")
                Dim cp As New clsLogging.ColorPair
                Dim index As Integer
                Dim rname As String = ""

                cp.Filter = newfilter
                If newcolorpicker = "" Then
                    cp.ColorStyle = newcolorstyle
                Else
                    cp.ColorStyle = newcolorpicker
                    If Not cp.ColorStyle.StartsWith("#") Then cp.ColorStyle = "#" & cp.ColorStyle
                End If

                index = gLogSystem.KeyPairs.Count + 1
                Do While index < 50
                    rname = "K" & Format(index, "000")
                    If Not gLogSystem.KeyPairs.ContainsKey(rname) Then Exit Do
                    index += 1
                Loop
                If index >= 50 Then
                    gLogColorMessage = "Could not add new keyword/color-style pair - only 50 are allowed."
                Else
                    Try
                        gLogSystem.KeyPairs.Add(rname, cp)
                        gLogSystem.SaveKeys()
                        divToUpdate.Add("divlogcolorstable", BuildLogColorsTable())
                    Catch ex As Exception
                        WriteMon("Error", "Exception adding new keyword/color-style pair: " & ex.Message)
                    End Try
                End If
            End If

        End If
        If parts.Count > 0 Then
            For i = 0 To parts.Count - 1
                Try
                    Dim gval As String
                    Dim key = parts.GetKey(i)

                    If key Is Nothing Then
                        Continue For
                    End If

                    If key = "clear_energy_db" Then
                        HSDBEnergy.ClearEnergyData()
                    ElseIf key = "fix_parent_child" Then
                        Labs.FixParentChild()
                        pageCommands.Add("popmessage", "Devices have been repaired, restart system and check startup log for warnings")
                    End If

                    If key = "action" And parts(key) = "registeronline" Or key = "action" And parts(key) = "registeronlineup" Then
                        Dim lid = parts("licid")
                        Dim lidup As String = ""
                        Dim passup As String = ""
                        Dim sb As StringBuilder
                        Dim itype As Integer

                        If parts(key) = "registeronlineup" Then
                            lidup = parts("licidup")
                            If lidup Is Nothing Then lidup = ""
                            passup = parts("passup")
                            If passup Is Nothing Then passup = ""
                        End If

                        If Not IsNumeric(lid) Then
                            pageCommands.Add("popmessage", "Error: License ID must be a number.")
                            GoTo skip1
                        End If

                        Dim pass As String = parts("password")

                        If lid.Length > 0 And pass.Length > 0 Then
                            If IsNumeric(lid) Then
                                itype = If(clsRegister.DoRegisterInternet(Scheduler.mdlComm.eHSJSON_Action.register, "valbedex", lid, pass, "", lidup, passup, "", "", "", 0, False, "", "", Nothing) = clsRegister.ProcessRegResponse.success, 0, 1)
                                If itype <> 0 Then
                                    If itype = 300 Then
                                        sb = New StringBuilder
                                        sb.Append(FormStart("registerup", "controlform", "post"))
                                        sb.Append("<br>Please enter the License ID of the")
                                        sb.Append("<br>product you are upgrading<br><br>")
                                        sb.Append("<input name='action' value='registeronlineup' type='hidden'>")
                                        sb.Append("<input name='item' value='hs3' type='hidden'>")
                                        sb.Append("<input name='licid' value='" & lid & "' type='hidden'>")
                                        sb.Append("<input name='password' value='" & pass & "' type='hidden'>")
                                        sb.Append(FormTextBox("Old License ID:", "licidup", "", 20))
                                        sb.Append("<br><br>")
                                        sb.Append(FormTextBox("Old Password:", "passup", "", 20))
                                        sb.Append("<br>")
                                        sb.Append(AddDialog("dyndialog", "", 0, True, PageName, "", "Need Old License", "Submit", -1, -1, False, False, True))
                                        sb.Append(FormEnd)
                                        divToUpdate.Add("dyndialog", sb.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")
                                    Else
                                        pageCommands.Add("popmessage", "Registration failed: " & clsRegister.LastErrorString)
                                    End If
                                Else
                                    pageCommands.Add("newpage", "registration?page=userinfo")
                                    gPISC_Ref.MyHSStartStop(False, False)
                                    Thread.Sleep(1000)
                                    gPISC_Ref.MyHSStartStop(True, False)
                                End If
                            Else
                                clsRegister.LastErrorString = "License ID is invalid"
                            End If
                        Else
                            divToUpdate.Add("errormessage", "License ID or Password are not in the correct format.")
                        End If
                    End If

skip1:

                    If key.ToLower = "scriptaccess" Then
                        If parts(key) = "checked" Then
                            gUserListScriptAccess = True
                        Else
                            gUserListScriptAccess = False
                        End If
                    End If

                    If key = "NEWUSER" Then
                        new_user = parts(key)
                    End If

                    If key = "NEWPASS" Then
                        new_pass = parts(key)
                    End If

                    If key = "USERRIGHTSNEW" Then
                        user_rights_new = parts(key)
                    End If

                    If key = "ADDNEWUSER" Then
                        Dim li As New Users
                        If new_user <> "" And new_pass <> "" Then
                            li.username = new_user
                            li.password = new_pass
                            Select Case user_rights_new.ToLower
                                Case "guest"
                                    li.Rights = Users.eUserRights.guest
                                Case "normal"
                                    li.Rights = Users.eUserRights.normal
                                Case "admin"
                                    li.Rights = Users.eUserRights.admin
                                Case "no access"
                                    li.Rights = Users.eUserRights.none
                                Case "guest + local"
                                    li.Rights = Users.eUserRights.guest_local
                                Case "normal + local"
                                    li.Rights = Users.eUserRights.normal_local
                                Case "admin + local"
                                    li.Rights = Users.eUserRights.admin_local
                            End Select
                            Dim add_new As Boolean = True
                            Try
                                For Each de As DictionaryEntry In UserList
                                    If CType(de.Value, Users).username.ToLower = li.username.ToLower Then
                                        add_new = False
                                        pageCommands.Add("popmessage", "User already exists, cannot add")
                                        Exit For
                                    End If
                                Next
                            Catch ex As Exception
                            End Try
                            If add_new Then
                                UserList.Add(li.username, li)
                                SaveUsers()
                            End If
                            divToUpdate.Add("Web12345Users", BuildWebUsersTab())
                        End If
                    End If

                    If key.StartsWith("Filter_") Then
                        gLogSystem.KeyPairs.Item(key.Substring(7)).Filter = parts(key)
                        divToUpdate.Add("divlogcolorstable", BuildLogColorsTable())
                        gLogSystem.SaveKeys()
                    End If
                    If key.StartsWith("ColorStyle_") Then
                        gLogSystem.KeyPairs.Item(key.Substring(11)).ColorStyle = parts(key)
                        divToUpdate.Add("divlogcolorstable", BuildLogColorsTable())
                        gLogSystem.SaveKeys()
                    End If
                    If key.StartsWith("ColorPicker_") Then
                        gLogSystem.KeyPairs.Item(key.Substring(12)).ColorStyle = parts(key)
                        divToUpdate.Add("divlogcolorstable", BuildLogColorsTable())
                        gLogSystem.SaveKeys()
                    End If

                    If key.StartsWith("del_logcolor_") Then
                        Try
                            gLogSystem.KeyPairs.Remove(key.Substring(13))
                            gLogSystem.SaveKeys()
                            divToUpdate.Add("divlogcolorstable", BuildLogColorsTable())
                        Catch ex As Exception

                        End Try
                    End If

                    If key.StartsWith("USERNAME_") Then
                        Dim li As Users = UserList.GetByIndex(Convert.ToInt32(key.Substring(9)))
                        If Not li Is Nothing Then
                            li.username = parts(key)
                        End If
                        SaveUsers()
                        divToUpdate.Add("Web12345Users", BuildWebUsersTab())
                    End If
                    If key.StartsWith("USERPASS_") Then
                        If parts(key) <> "****" Then
                            Dim li As Users = UserList.GetByIndex(Convert.ToInt32(key.Substring(9)))
                            If Not li Is Nothing Then
                                li.password = parts(key)
                            End If
                            SaveUsers()
                            divToUpdate.Add("Web12345Users", BuildWebUsersTab())
                        Else
                            pageCommands.Add("popmessage", "Please enter a new password")
                        End If
                    End If
                    If key.StartsWith("USERRIGHTS_") Then
                        Dim li As Users = UserList.GetByIndex(Convert.ToInt32(key.Substring(11)))
                        If Not li Is Nothing Then
                            Select Case parts(key).ToLower
                                Case "guest"
                                    li.Rights = Users.eUserRights.guest
                                Case "normal"
                                    li.Rights = Users.eUserRights.normal
                                Case "admin"
                                    li.Rights = Users.eUserRights.admin
                                Case "no access"
                                    li.Rights = Users.eUserRights.none
                                Case "guest + local"
                                    li.Rights = Users.eUserRights.guest_local
                                Case "normal + local"
                                    li.Rights = Users.eUserRights.normal_local
                                Case "admin + local"
                                    li.Rights = Users.eUserRights.admin_local
                            End Select
                        End If
                        SaveUsers()
                        divToUpdate.Add("Web12345Users", BuildWebUsersTab())
                    End If

                    If key.StartsWith("USERDELETE_") Then
                        UserList.RemoveAt(Convert.ToInt32(key.Substring(11)))
                        SaveUsers()
                        divToUpdate.Add("Web12345Users", BuildWebUsersTab())
                    End If

                    If key.StartsWith("USEREVENTS_") Then
                        gval = parts(key).Trim
                        Dim li As Users = UserList.GetByIndex(Convert.ToInt32(key.Substring(11)))
                        If gval = "checked" Then
                            li.page_access = li.page_access Or Users.ePageAccess.events_page
                        ElseIf gval = "unchecked" Then
                            li.page_access = li.page_access And Not Users.ePageAccess.events_page
                        End If
                        SaveUsers()
                        divToUpdate.Add("Web12345Users", BuildWebUsersTab())
                    End If
                    If key.StartsWith("USERCOUNTERSTIMERS_") Then
                        gval = parts(key).Trim
                        Dim li As Users = UserList.GetByIndex(Convert.ToInt32(key.Substring(19)))
                        If gval = "checked" Then
                            li.page_access = li.page_access Or Users.ePageAccess.counters_timers_page
                        ElseIf gval = "unchecked" Then
                            li.page_access = li.page_access And Not Users.ePageAccess.counters_timers_page
                        End If
                        SaveUsers()
                        divToUpdate.Add("Web12345Users", BuildWebUsersTab())
                    End If
                    If key.StartsWith("USERLOG_") Then
                        gval = parts(key).Trim
                        Dim li As Users = UserList.GetByIndex(Convert.ToInt32(key.Substring(8)))
                        If gval = "checked" Then
                            li.page_access = li.page_access Or Users.ePageAccess.event_log_page
                        ElseIf gval = "unchecked" Then
                            li.page_access = li.page_access And Not Users.ePageAccess.event_log_page
                        End If
                        SaveUsers()
                        divToUpdate.Add("Web12345Users", BuildWebUsersTab())
                    End If

                    If key.StartsWith("SETRESET_") Then
                        gval = parts(key).Trim
                        If gval = "checked" Then gval = "True"
                        If gval = "unchecked" Then gval = "False"
                        key = key.Replace("SETRESET_", "")
                        Dim section As String = parts("SETRESETSECTION_" & key)

                        If section Is Nothing Then
                            section = "Settings"
                        Else
                            If section = "" Then section = "Settings"
                        End If

                        Dim inifile As String = parts("SETRESETINIFILE_" & key)

                        If inifile Is Nothing Then inifile = ""

                        Dim tr As SetupLayout.TabRow
                        Dim found As Boolean = False
                        For l = 0 To UBound(TabLayout.TabLayout)
                            tr = TabLayout.TabLayout(l)
                            If tr.StrVarName = key Then
                                If tr.FunctionToCallOnPost <> "" Then
                                    If CBool(GetType(WebUISetup).GetMethod(tr.FunctionToCallOnPost).Invoke(Me, {key, gval, True})) Then
                                        SettingsManager.setVar(section, key, gval, True, "")
                                    End If
                                    found = True
                                    divToUpdate.Add(tr.StrTabName, BuildTab(tr.StrTabName))
                                End If
                                Exit For
                            End If
                        Next
                        If found = False Then
                            If key <> "gPageViews" Then SettingsManager.setVar(section, key, gval, True, inifile)
                        End If
                    End If

                    If parts(key) IsNot Nothing Then
                        gval = parts(key).Trim
                    End If

                    If parts("id") = "add_cam" Then
                        If GetSettingWithFile("", "Manual Cameras", "url_UnNamed", "", "hspi_HSTouch.ini") <> "" Then
                            pageCommands.Add("popmessage", "Cannot add a new camera, a camera named ""UnNamed"" already exists, rename that camera first.")
                        End If
                        SaveSettingWithFile("Manual Cameras", "url_UnNamed", "http://", "hspi_HSTouch.ini")
                        Dim camguid As Guid = Guid.NewGuid
                        SaveSettingWithFile("Manual Cameras", "guid_UnNamed", camguid.ToString, "hspi_HSTouch.ini")

                        HST_Server.ManualCameraAccess.LoadCameras()
                        divToUpdate.Add("Web1234Cameras", BuildCamerasTab())
                        Exit For
                    End If

                    If key = "framerate" Then
                        SaveSettingWithFile("Settings", "gFrameRate", gval, "hspi_HSTouch.ini")
                    ElseIf key = "hres" Then
                        SaveSettingWithFile("Settings", "hres", gval, "hspi_HSTouch.ini")
                    ElseIf key = "vres" Then
                        SaveSettingWithFile("Settings", "vres", gval, "hspi_HSTouch.ini")
                    ElseIf key.StartsWith("cam_") Then
                        Dim tmp = key.Substring(4)
                        Dim origcamname As String = DecodeHex(tmp)
                        Dim newcamname As String = gval
                        Dim url As String = GetSettingWithFile("", "Manual Cameras", "url_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim panrightstart As String = GetSettingWithFile("", "Manual Cameras", "urlpanrightstart_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim panrightstop As String = GetSettingWithFile("", "Manual Cameras", "urlpanrightstop_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim panleftstart As String = GetSettingWithFile("", "Manual Cameras", "urlpanleftstart_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim panleftstop As String = GetSettingWithFile("", "Manual Cameras", "urlpanleftstop_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim panupstart As String = GetSettingWithFile("", "Manual Cameras", "urlpanupstart_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim panupstop As String = GetSettingWithFile("", "Manual Cameras", "urlpanupstop_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim pandownstart As String = GetSettingWithFile("", "Manual Cameras", "urlpandownstart_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim pandownstop As String = GetSettingWithFile("", "Manual Cameras", "urlpandownstop_" & origcamname, "", "hspi_HSTouch.ini")
                        Dim camguid As String = GetSettingWithFile("", "Manual Cameras", "guid_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "url_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & origcamname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "guid_" & origcamname, "", "hspi_HSTouch.ini")

                        SaveSettingWithFile("Manual Cameras", "url_" & newcamname, url, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & newcamname, panrightstart, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & newcamname, panrightstop, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & newcamname, panleftstart, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & newcamname, panleftstop, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & newcamname, panupstart, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & newcamname, panupstop, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & newcamname, pandownstart, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & newcamname, pandownstop, "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "guid_" & newcamname, camguid, "hspi_HSTouch.ini")

                        HST_Server.ManualCameraAccess.LoadCameras()
                        divToUpdate.Add("Web1234Cameras", BuildCamerasTab())
                    End If

                    If key.StartsWith("url_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "url_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlstream_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlstream_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlpanrightstart_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlpanrightstop_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlpanleftstart_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlpanleftstop_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlpanupstart_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlpanupstop_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlpandownstart_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If
                    If key.StartsWith("urlpandownstop_") Then
                        Dim tname As String = key.Substring(key.IndexOf("_") + 1)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If

                    If key.StartsWith("delauto_") Then
                        Dim tname As String = key.Substring(8)
                        Dim camname = DecodeHex(tname)
                        HST_Server.FoscamAccess.RemoveCamera(camname)
                        divToUpdate.Add("Web1234Cameras", BuildCamerasTab())
                    End If
                    If key.StartsWith("camuserauto_") Then
                        Dim tname As String = key.Substring(12)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Cameras", "user_" & camname, gval, "hspi_HSTouch.ini")
                    End If
                    If key.StartsWith("campassauto_") Then
                        Dim tname As String = key.Substring(12)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Cameras", "pass_" & camname, gval, "hspi_HSTouch.ini")
                    End If

                    If key.StartsWith("del_") Then
                        Dim tname As String = key.Substring(4)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Manual Cameras", "url_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlstream_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & camname, "", "hspi_HSTouch.ini")
                        SaveSettingWithFile("Manual Cameras", "guid_" & camname, "", "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                        divToUpdate.Add("Web1234Cameras", BuildCamerasTab())
                    End If

                    If key.StartsWith("camuser_") Then
                        Dim tname As String = key.Substring(8)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Cameras", "user_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If

                    If key.StartsWith("campass_") Then
                        Dim tname As String = key.Substring(8)
                        Dim camname = DecodeHex(tname)
                        SaveSettingWithFile("Cameras", "pass_" & camname, gval, "hspi_HSTouch.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                    End If

                Catch ex As Exception
                    WriteMon("Error", "In setup postback: " & ex.Message)
                End Try
            Next
        End If
        Return MyBase.postBackProc(state, Data)
    End Function

End Class
End Namespace
