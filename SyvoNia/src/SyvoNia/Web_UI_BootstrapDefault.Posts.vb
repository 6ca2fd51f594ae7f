Imports System.IO
Imports System.Web
Imports Scheduler

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault

#Region "Posts: backup, system, scripts, wizard, shop, notifications"

    Private Sub BackupPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(querystring)

        Try
            ' An uploaded backup arrives as <id>_Temp_File / <id>_Original_File (see the web
            ' server's upload handling); it is put in the backup folder and prepared for restore.
            Dim upload As String = parts("upload_backup_Temp_File")
            If Not StringIsNullOrEmpty(upload) Then
                Dim origFile As String = Path.GetFileName(parts("upload_backup_Original_File"))
                If Not IsPlainFileName(origFile) OrElse Not origFile.ToLower.EndsWith(".zip") Then
                    pageCommands.Add("popwarningmessage", "Only a backup .zip file can be restored.")
                    Exit Sub
                End If
                If Not PathIsUnderFolder(FixPath(gExePath & "\Temp\"), upload) Then Throw New ArgumentException("Invalid file name.")
                File.Copy(upload, BackupManager.BackupFolder() & origFile, True)
                BackupManager.upload_file_complete = True
                BackupManager.RestorePrep(origFile)
                pageCommands.Add("REFRESH", "TRUE")
                Exit Sub
            End If

            Select Case parts("action")
                Case "backup_now", "backup_cloud"
                    Dim msg As String = BackupManager.BackupConfigStart(parts("action") = "backup_now")
                    If msg <> "" Then
                        pageCommands.Add("popwarningmessage", msg)
                    Else
                        pageCommands.Add("popmessage", "Backup started")
                    End If
                Case "update_status"
                    divToUpdate.Add("backup_status", HttpUtility.HtmlEncode(BackupManager.backup_status))
                    divToUpdate.Add("backup_progress", BackupManager.backup_progress.ToString)
                    divToUpdate.Add("restore_progress", BackupManager.restore_prep_progress.ToString)
                    divToUpdate.Add("restore_error", HttpUtility.HtmlEncode(BackupManager.restore_error))
                Case "select_restore_date"
                    Global_UtilsVALBEDEX.functions.restore_date_selected = parts("date")
                    pageCommands.Add("REFRESH", "TRUE")
                Case "restore", "restore_cloud"
                    Dim sFile As String = parts("file")
                    If Not IsPlainFileName(sFile) Then
                        pageCommands.Add("popwarningmessage", "Select a backup file to restore.")
                        Exit Sub
                    End If
                    If parts("action") = "restore" Then
                        BackupManager.RestorePrep(sFile)
                    Else
                        BackupManager.RestorePrepCloud(sFile)
                    End If
                    pageCommands.Add("popmessage", "The backup is being prepared; it is restored at the next start.")
                Case "save_settings"
                    SetupJustSettings(state, querystring)
                    BackupManager.Init()
            End Select
        Catch ex As Exception
            pageCommands.Add("popwarningmessage", "Backup: " & ex.Message)
        End Try
    End Sub

    Private Sub SystemPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(querystring)

        Select Case parts("action")
            Case "shutdown_hs"
                gPISC_Ref.ShutDown(False, False)
            Case "restart_system"
                gPISC_Ref.ShutDown(True, False)
                pageCommands.Add("newpage", "countdown.html?timeout=220&hidesearch=true&targeturl=devices.html")
        End Select
    End Sub

    Private Sub EditScriptPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(querystring)
        Dim sFile As String = parts("file")

        If StringIsNullOrEmpty(sFile) OrElse Not IsPlainFileName(sFile.Trim) Then
            pageCommands.Add("popwarningmessage", "A script file name is required.")
            Exit Sub
        End If
        sFile = sFile.Trim
        ' Encrypted scripts are never shown or written here (script_text refuses them too).
        If sFile.ToLower.EndsWith(".vben") Then Exit Sub
        Dim sPath As String = FixPath(gExePath & "\scripts\" & sFile)

        Try
            Select Case parts("action")
                Case "save_script"
                    File.WriteAllText(sPath, If(parts("script_text"), ""))
                    pageCommands.Add("popsuccessmessage", "Script saved")
                Case "new_script"
                    If File.Exists(sPath) Then
                        pageCommands.Add("popwarningmessage", "A script with that name already exists.")
                        Exit Sub
                    End If
                    File.WriteAllText(sPath, "")
                    pageCommands.Add("newpage", "editscript.html?file=" & HttpUtility.UrlEncode(sFile))
                Case "delete_script"
                    File.Delete(sPath)
                    pageCommands.Add("newpage", "runscript.html")
            End Select
        Catch ex As Exception
            pageCommands.Add("popwarningmessage", "Script " & sFile & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The first-start wizard posts the same general settings (location, units, ...) as the
    ''' General setup tab.
    ''' </summary>
    Private Sub WizardSettingsPost(ByRef state As StateObject, ByVal querystring As String)
        SetupGeneral(state, querystring)
    End Sub

    ''' <summary>
    ''' Plug-in catalogue (shop.html, and plug_install from plugins.html). Installing enables the
    ''' plug-in through UpdaterV2.SetPluginState, which keeps the licence checks; buying goes to
    ''' the registration page.
    ''' </summary>
    Private Sub ShopPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(querystring)

        Select Case parts("action")
            Case "search"
                Global_UtilsVALBEDEX.functions.selected_plugin_search = If(parts("search"), "").Trim
                pageCommands.Add("REFRESH", "TRUE")
            Case "select_plugin"
                Global_UtilsVALBEDEX.functions.selected_plugin_id = parts("plugid")
                Global_UtilsVALBEDEX.functions.selected_plugin_version = parts("version")
                Global_UtilsVALBEDEX.functions.selected_plugin_beta = parts("beta")
                pageCommands.Add("REFRESH", "TRUE")
            Case "download_updates", "sync_packages"
                PluginsPost(state, querystring)
            Case "plug_install"
                Dim plugid As String = parts("plugid")
                If StringIsNullOrEmpty(plugid) Then
                    pageCommands.Add("popwarningmessage", "Cannot find selected plugin, try a page refresh")
                    Exit Sub
                End If
                Dim msg As String = UpdaterV2.DownloadAndInstall(plugid, parts("version"))
                If msg = "" Then msg = UpdaterV2.SetPluginState(plugid, True)
                If msg <> "" Then
                    pageCommands.Add("popwarningmessage", msg)
                Else
                    pageCommands.Add("popsuccessmessage", "Plugin installed")
                    pageCommands.Add("refresh", "true")
                End If
            Case "buy_plugin"
                pageCommands.Add("newpage", "register.html?plugid=" & HttpUtility.UrlEncode(parts("plugid")) & "&plugname=" & HttpUtility.UrlEncode(parts("plugname")))
        End Select
    End Sub

    Private Sub NotificationPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(querystring)

        Try
            Select Case parts("action")
                Case "mark_read"
                    gNotificationManager.MarkRead(parts("guid"))
                Case "mark_all_read"
                    gNotificationManager.MarkAllRead()
                Case "delete_read"
                    gNotificationManager.DeleteMarked()
                Case "show_read", "show_unread"
                    Global_UtilsVALBEDEX.functions.notification_set_showingread(parts("action") = "show_read")
                Case "refresh"
                    Global_UtilsVALBEDEX.functions.notification_download()
                Case "save_settings"
                    SetupJustSettings(state, querystring)
                    Exit Sub
                Case Else
                    Exit Sub
            End Select
        Catch ex As Exception
            pageCommands.Add("popwarningmessage", "Notifications: " & ex.Message)
        End Try
        pageCommands.Add("REFRESH", "TRUE")
    End Sub

#End Region

End Class
End Namespace
