' Handles the setup page's posted actions and reports results back to the browser by adding
' entries to pageCommands or divToUpdate. PluginPost takes a JSON body and forwards edited plugin
' settings or device config values to the plugin. SetupGeneral and SetupCategories parse a
' URL-encoded query string and switch on its "action" value. BuildSetupUpdatesInfo supplies the
' HTML that the update_check action puts in the "updates_info" block. IsPlainFileName guards every
' user-supplied config name before it is joined to a folder path.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Web
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.Web_UI_Util

Namespace SyvoNia
    Partial Public Class Web_UI_BootstrapDefault
        Inherits clsPageBuilder

        ''' <summary>
        ''' Returns True only when exactly one user in Global_Lists.UserList holds any of the bits
        ''' in rights_check; zero matches or two or more return False. If an exception is caught,
        ''' the empty Catch falls out of the function, which then returns the Boolean default,
        ''' False.
        ''' </summary>
        Private Function CheckLastUserRights(ByVal rights_check As Integer) As Boolean
            Try
                Dim CountUsersWithThisRight As Integer

                For Each kvp As DictionaryEntry In Scheduler.Global_Lists.UserList
                    ' The And here is bitwise, and any non-zero result counts as True. For
                    ' example, Rights 6 And 2 gives 2 and the user is counted, while Rights 5 And
                    ' 2 gives 0 and the user is skipped.
                    If ((CType(kvp.Value, Users).Rights) And rights_check) Then
                        CountUsersWithThisRight += 1
                    End If
                Next
                If CountUsersWithThisRight = 1 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Accepts only a single file name with no folder part. It rejects Nothing, "", ".", "..",
        ''' any path separator and any character the platform marks invalid in file names, so
        ''' "..\x.json" and "sub/x.json" both fail.
        ''' </summary>
        Private Shared Function IsPlainFileName(ByVal name As String) As Boolean
            If name Is Nothing OrElse name = "" OrElse name = "." OrElse name = ".." Then Return False
            ' Both separators are tested explicitly because on non-Windows platforms
            ' Path.GetInvalidFileNameChars does not include the backslash.
            If name.IndexOfAny(New Char() {"/"c, "\"c}) >= 0 Then Return False
            Return name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
        End Function

        ''' <summary>
        ''' Here querystring holds JSON, not a query string. buttonId chooses between saving plugin
        ''' settings pages and saving one device's config page. In both cases only views found in
        ''' the plugin's cached pages are sent, each paired with its posted value. Any exception,
        ''' including a refusal from the plugin, is written to the console and rethrown to the
        ''' caller.
        ''' </summary>
        Private Sub PluginPost(ByRef state As StateObject, ByVal querystring As String)

            ' grab plugin instance

            Try

                Dim pp As [SettingsPostData] = DirectCast(JsonConvert.DeserializeObject(querystring, GetType([SettingsPostData])), [SettingsPostData])
                ' Lowercasing makes the button id case-insensitive; a missing buttonId throws here
                ' and is rethrown.
                Select Case pp.buttonId.ToLower()

                    Case "save_plugin_settings"

                        ' The null-conditional call means an unknown plugid gives pi = Nothing,
                        ' and this case then does nothing and raises no error.
                        Dim plugin As ModernPluginHolder = gHSPI.GetV2PluginByID(pp.plugid)
                        Dim pi As IPlugin = CType(plugin?.GetInterface(), IPlugin)
                        If (pi IsNot Nothing) Then
                            Dim new_collection As New HomeSeer.Jui.Views.SettingsCollection()
                            Dim pages As Dictionary(Of String, Page) = New Dictionary(Of String, Page)()
                            For Each rep As JuiViewChange In pp.changes
                                ' Changes whose page is not in the cache are skipped without
                                ' notice. If no change matches, an empty collection is still
                                ' serialized and sent to the plugin.
                                If (plugin.SettingsCollectionCache IsNot Nothing AndAlso plugin.SettingsCollectionCache.ContainsPageId(rep.PageId)) Then
                                    Dim jui_view As AbstractView = plugin.SettingsCollectionCache(rep.PageId).GetViewById(rep.Id)

                                    'Add 'jui_view' to new collection
                                    If (Not new_collection.ContainsPageId(rep.PageId)) Then
                                        ' A page is created only on the first change for that page
                                        ' id, and the id is used as both the page id and its
                                        ' title.
                                        new_collection.Add(Page.Factory.CreateSettingPage(rep.PageId, rep.PageId))
                                    End If
                                    ' The cached view supplies the view definition, and rep.Value
                                    ' supplies the new value recorded as a delta.
                                    new_collection(rep.PageId).AddViewDelta(jui_view, rep.Value)
                                End If
                            Next

                            'Send over settings pages
                            Dim json_str As String = new_collection.ToJsonString()
                            ' A False result from the plugin becomes an exception, so the caller
                            ' sees the failure rather than silence.
                            If (Not pi.SaveJuiSettingsPages(json_str)) Then
                                Throw New Exception("Save failed for unknown reason")
                            End If
                        End If

                    Case "save_device_config"

                        Dim plugin As ModernPluginHolder = gHSPI.GetV2PluginByID(pp.plugid)
                        Dim pi As IPlugin = CType(plugin?.GetInterface(), IPlugin)

                        If (pi IsNot Nothing) Then
                            ' The page id comes from the first change. An empty changes list
                            ' throws here, and that exception is logged and rethrown.
                            Dim page_id As String = pp.changes(0).PageId
                            Dim new_page = Page.Factory.CreateDeviceConfigPage(page_id, $"{page_id} changes")
                            For Each rep As JuiViewChange In pp.changes
                                ' Every change is looked up in the single cached page for
                                ' pp.devRef. If that device has no cached page, the page is sent
                                ' with no deltas.
                                If (plugin.DeviceConfigPageCache IsNot Nothing AndAlso plugin.DeviceConfigPageCache.ContainsKey(pp.devRef)) Then
                                    Dim jui_view As AbstractView = plugin.DeviceConfigPageCache(pp.devRef).GetViewById(rep.Id)

                                    'Add 'jui_view' to new page
                                    new_page.AddViewDelta(jui_view, rep.Value)
                                End If
                            Next

                            'Send over device config page
                            Dim json_str As String = new_page.ToJsonString()
                            If (Not pi.SaveJuiDeviceConfigPage(json_str, pp.devRef)) Then
                                Throw New Exception("Save failed for unknown reason")
                            End If
                        End If

                    Case Else
                        Throw New Exception("Invalid action type or malformed data")

                End Select

            Catch ex As Exception
                ' The message goes only to the console; the exception still propagates to the
                ' caller.
                Console.WriteLine("Error in PluginPost : " & ex.Message)
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Parses querystring as URL-encoded form data and runs the branch named by "action". A
        ''' missing action matches no Case, so nothing happens. Feedback is given only through
        ''' pageCommands keys such as "popmessage", "popwarningmessage", "popsuccessmessage",
        ''' "newpage" and "REFRESH", plus divToUpdate.
        ''' </summary>
        Private Sub SetupGeneral(ByRef state As StateObject, ByVal querystring As String)
            Dim parts As System.Collections.Specialized.NameValueCollection = Nothing

            parts = HttpUtility.ParseQueryString(querystring)

            Dim ActionVar As String = parts("action")

            ' Any exception in an action is shown on the page as a warning message.
            Try
                Select Case ActionVar
                    Case "delete_energy_db"
                        Try
                            ' File.Delete does not throw when the file is already absent, so the
                            ' energy subsystem is restarted even if the database did not exist.
                            File.Delete(FixPath(gExePath & "\Data\Energy\Energy.hsd"))
                            StartUp_StartEnergy_Real()
                        Catch ex As Exception
                            WriteMon(Logging.ELogType.Warning, "HomeSeer", "There was an error while attempting to reset the Energy database: " & ex.Message)
                        End Try
                    Case "delete_history_db"
                        Try
                            ' When no history database is open this does nothing and shows no
                            ' message. The info log line is written only after the delete, vacuum
                            ' and checkpoint calls all return without error, in that order.
                            If HSDBHistory IsNot Nothing Then
                                HSDBHistory.DeleteAll()
                                HSDBHistory.VacuumDB()
                                HSDBHistory.CheckpointWAL()
                                WriteMon(Logging.ELogType.Info, "HomeSeer", "All recorded device history was cleared.")
                            End If
                        Catch ex As Exception
                            WriteMon(Logging.ELogType.Warning, "HomeSeer", "There was an error while attempting to clear the device history database: " & ex.Message)
                        End Try
                    Case "update_check"
                        Dim ErrTxt As String = ""
                        ' ErrTxt is filled through its ByRef argument and takes priority over
                        ' everything else. Only when it stays empty is the updates block rebuilt.
                        ' An empty upd then adds the "already installed" popup.
                        Dim upd As String = CheckUpdateAvailable(ErrTxt)
                        Console.WriteLine("updateavailable:" & upd)
                        If ErrTxt <> "" Then
                            pageCommands.Add("popmessage", ErrTxt)
                        Else
                            ' The HTML from BuildSetupUpdatesInfo is sent under the "updates_info"
                            ' key, and the new buttons it shows depend on the version values read
                            ' there.
                            divToUpdate.Add("updates_info", BuildSetupUpdatesInfo())

                            'system is up to date, check for beta
                            If upd = "" Then
                                pageCommands.Add("popmessage", "Latest version is already installed, but a Beta might be available.")
                            End If
                        End If
                    Case "release_install"
                        Try
                            ' An empty message means the update began, and the browser goes to a
                            ' countdown page (timeout=220) that then opens devices.html.
                            ' Exceptions are shown to the user as a message.
                            Dim updmsg As String = UpdateNow(False)
                            If updmsg <> "" Then
                                pageCommands.Add("popmessage", updmsg)
                            Else
                                pageCommands.Add("newpage", "countdown.html?timeout=220&hidesearch=true&targeturl=devices.html")
                            End If
                        Catch ex As Exception
                            pageCommands.Add("popmessage", "Error installing update: " & ex.Message)
                        End Try

                    ' Behaves the same as release_install, except that UpdateNow receives True.
                    Case "install_beta"
                        Try
                            Dim updmsg As String = UpdateNow(True)
                            If updmsg <> "" Then
                                pageCommands.Add("popmessage", updmsg)
                            Else
                                pageCommands.Add("newpage", "countdown.html?timeout=220&hidesearch=true&targeturl=devices.html")
                            End If
                        Catch ex As Exception
                            pageCommands.Add("popmessage", "Error installing update: " & ex.Message)
                        End Try

                    Case "save_settings"
                        'Return general settings
                        Dim qsCount As Integer = parts.Count - 1
                        Dim val As String
                        Dim Section As String
                        Dim restoreEnergy As Boolean
                        For screenCounter As Integer = 0 To qsCount
                            Section = parts.GetKey(screenCounter)
                            ' If the same key is posted more than once, NameValueCollection
                            ' returns the values joined by commas, and that joined string is what
                            ' gets stored.
                            val = parts(Section).Trim
                            If SettingsManager.checkIsVar(Section) = True Then
                                If val = "on" Then
                                    val = "True"
                                End If
                                ' The sunrise and sunset times are recomputed after each of these
                                ' three keys is saved, so a form that posts all three triggers the
                                ' recomputation three times.
                                If Section = "gLocationSelection" OrElse Section = "gLatitude" OrElse Section = "gLongitude" Then
                                    SettingsManager.setVar("Settings", Section, val, True, "")
                                    GetSunRiseSunSet()
                                ElseIf Section = "gEnableEnergy" Then
                                    ' gEnableEnergy is read before setVar runs, so the energy
                                    ' subsystem restarts only on a change from off to on. A form
                                    ' that was already on stays on and does not restart it.
                                    If gEnableEnergy = False And val = "True" Then
                                        restoreEnergy = True
                                    End If
                                    SettingsManager.setVar("Settings", Section, val, True, "")
                                    If restoreEnergy Then StartUp_StartEnergy_Real()
                                Else
                                    SettingsManager.setVar("Settings", Section, val, True, "")
                                End If
                            End If
                        Next

                        ' Each geolocation entry must split into exactly four comma fields. The
                        ' third field is compared to gLongitude and the fourth to gLatitude as
                        ' exact strings. When no entry matches, the selection is stored as manual
                        ' entry.
                        Dim geolocations = functions.geolocations()
                        Dim matchLocation As String = ""
                        For Each location In geolocations
                            Dim components() As String = location.Split(","c)
                            If components IsNot Nothing AndAlso components.Count = 4 Then
                                Dim nameVal As String = components(2)
                                Dim codeVal As String = components(3)

                                If (nameVal = gLongitude.ToString) And (codeVal = gLatitude.ToString) Then
                                    matchLocation = location
                                    Exit For
                                End If
                            End If
                        Next
                        If matchLocation = "" Then
                            gLocationSelection = "(Manually enter Latitude and Longitude)"
                            SettingsManager.setVar("Settings", "gLocationSelection", gLocationSelection, True, "")
                        End If
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "remove_log_color"
                        Dim rKey As String = parts("key")
                        ' A missing or empty key exits without saving or refreshing.
                        If StringIsNullOrEmpty(rKey) Then Exit Select
                        gLogSystem.KeyPairs.Remove(rKey)
                        gLogSystem.SaveKeys()
                        pageCommands.Add("REFRESH", "TRUE")

                    Case "add_log_color"

                        Dim keyword As String = parts("log_color_keyword")
                        Dim style As String = parts("log_color_style")
                        Dim color As String = parts("log_color_color")
                        ' Requires a keyword and at least one of style or color; otherwise a
                        ' warning is shown and nothing is saved.
                        If (StringIsNullOrEmpty(style) And StringIsNullOrEmpty(color)) Or StringIsNullOrEmpty(keyword) Then
                            pageCommands.Add("popwarningmessage", "Missing input, keyword or style/color.")
                            Exit Select
                        End If
                        Dim newPair As New clsLogging.ColorPair
                        ' A missing color also equals "" in Visual Basic, so style is used then.
                        ' Any given color takes precedence over style and gets a "#" prefix when
                        ' it lacks one, so "ff0000" becomes "#ff0000".
                        If color = "" Then
                            newPair.ColorStyle = style
                        Else
                            newPair.ColorStyle = color
                            If Not newPair.ColorStyle.StartsWith("#") Then
                                newPair.ColorStyle = "#" & newPair.ColorStyle
                            End If
                        End If
                        newPair.Filter = keyword
                        Dim i As Integer
                        Dim keyPair As String = ""
                        ' Searches for a free key named "K" plus a three-digit number, starting at
                        ' the current count plus one. For example, with 4 pairs it tries "K005",
                        ' then "K006" if that is taken. The search stops once i reaches 50, so the
                        ' highest key ever produced is "K049".
                        i = gLogSystem.KeyPairs.Count + 1
                        Do
                            If i >= 50 Then
                                pageCommands.Add("popwarningmessage", "Could not add new keyword/color-style pair - only 50 are allowed.")
                                keyPair = ""
                                Exit Do
                            End If
                            keyPair = "K" & Format(i, "000")
                            If Not gLogSystem.KeyPairs.ContainsKey(keyPair) Then
                                Exit Do
                            End If
                            i += 1
                        Loop
                        ' An empty keyPair means the limit was hit; the page is refreshed in
                        ' either case.
                        If keyPair <> "" Then
                            Try
                                gLogSystem.KeyPairs.Add(keyPair, newPair)
                                gLogSystem.SaveKeys()
                            Catch ex As Exception
                                WriteMon("Error", "Exception adding new keyword/color-style pair: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            End Try
                        End If
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "new_config"
                        Dim NewVal As String = parts("newconfigname")
                        If NewVal Is Nothing Then Exit Select
                        ' The "(Import)" marker is removed first. A name ending in ".hsd" (checked
                        ' case-insensitively) becomes its base name plus ".json", so "Home.hsd"
                        ' becomes "Home.json". Any other name lacking the case-sensitive ".json"
                        ' suffix gets it appended, so "Home.JSON" becomes "Home.JSON.json".
                        NewVal = NewVal.Replace("(Import)", "").Trim

                        If NewVal.ToLower.EndsWith(".hsd") Then
                            NewVal = Path.GetFileNameWithoutExtension(NewVal) & ".json"
                        End If

                        If Not NewVal.EndsWith(".json") Then
                            NewVal &= ".json"
                        End If
                        If Not IsPlainFileName(NewVal) Then Exit Select
                        ' The new file goes in the same folder as the current configuration, and
                        ' an existing name is refused with a warning.
                        Dim newConfigFile As String = FixPath(Path.GetDirectoryName(gConfigFilename) & "\" & NewVal)
                        If File.Exists(newConfigFile) Then
                            pageCommands.Add("popwarningmessage", "New config file already exists, pick a different name")
                            Exit Select
                        End If
                        ' The full path is set before LoadConfig runs, but only the file name is
                        ' stored in the settings. The global is then rebuilt under the Data
                        ' folder, which matches the earlier path only when the current config
                        ' already lived there.
                        gConfigFilename = newConfigFile
                        HSDB.LoadConfig(gConfigFilename, True)
                        SettingsManager.setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                        gConfigFilename = FixPath(gExePath & "\" & "Data\" & gConfigFilename)
                        pageCommands.Add("popsuccessmessage", "New configuration has been created")
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "rename_config"
                        Dim NewName As String = parts("newname")
                        If NewName Is Nothing Then Exit Select
                        ' Validation uses the name with ".json" added, because that is the name
                        ' actually created.
                        If Not IsPlainFileName(NewName & ".json") Then Exit Select
                        Try
                            Dim OldName As String = Path.GetFileName(gConfigFilename)
                            ' String.Replace changes every occurrence of the old file name in the
                            ' full path, not only the last segment.
                            Dim newfile As String = gConfigFilename.Replace(OldName, NewName & ".json")
                            ' The global and the stored setting change only after the move
                            ' succeeds. A failure leaves both unchanged, shows the error, and the
                            ' page still refreshes.
                            Directory.Move(gConfigFilename, newfile)
                            gConfigFilename = newfile
                            HSDB.UpdateFolderName(Path.GetFileName(gConfigFilename))
                            SettingsManager.setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                            pageCommands.Add("popsuccessmessage", "Configuration has been renamed")
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Error with rename: " & ex.Message)
                        End Try
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "switch_config"
                        ' The target must already exist, as a file or a folder, under the Data
                        ' folder beside the executable; otherwise nothing happens and no message
                        ' is shown.
                        Dim Val As String = parts("file")
                        If Val Is Nothing Then Exit Select
                        Val = Val.Replace("(Import)", "").Trim
                        If Not IsPlainFileName(Val) Then Exit Select
                        Dim ValFull As String = FixPath(gExePath & "\" & "Data\" & Val)
                        If Not (File.Exists(ValFull) Or Directory.Exists(ValFull)) Then
                            Exit Select
                        End If

                        gConfigFilename = ValFull
                        SettingsManager.setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                        ' Only the file name is persisted, and the global is rebuilt to the same
                        ' Data path before loading. LoadConfig receives False here, where
                        ' new_config passes True.
                        gConfigFilename = FixPath(gExePath & "\" & "Data\" & gConfigFilename)
                        HSDB.LoadConfig(gConfigFilename, False)
                        pageCommands.Add("popsuccessmessage", "Configuration has been changed")
                        pageCommands.Add("REFRESH", "TRUE")
                    Case "cancel"
                        pageCommands.Add("REFRESH", "TRUE")
                End Select
            Catch ex As Exception
                pageCommands.Add("popwarningmessage", "Error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds three rows: the current version with a Check Update button that posts
        ''' update_check, the latest release, and the latest beta. Version strings are HTML-encoded,
        ''' and release notes URLs are JavaScript-string-encoded inside the onclick handler. Any
        ''' exception returns "", so the updates block is emptied.
        ''' </summary>
        Private Function BuildSetupUpdatesInfo() As String
            Try

                Dim sb As New System.Text.StringBuilder

                Dim current As String = functions.hs_version()
                Dim release_install As String = functions.release_version_available
                Dim beta_install As String = functions.beta_version_available
                Dim release_notes_url As String = functions.release_notes_url
                Dim release_notes_url_beta As String = functions.release_notes_url_beta

                sb.Append("<div class='row mt-1 mb-1 no-gutters align-items-center'>")
                sb.Append("Current Version: " & HttpUtility.HtmlEncode(current))
                sb.Append("<button type='button' onclick='$(""#loading"").show();' action='update_check' class='btn btn-default'>Check Update</button>")
                sb.Append("</div>")

                sb.Append("<div class='row mt-1 mb-1 no-gutters align-items-center'>")
                sb.Append("Latest Release: " & HttpUtility.HtmlEncode(release_install) & " ")
                ' The install button appears only when a release exists and
                ' CompareFileVersion(current, release) returns -1. The release notes button in
                ' this row does not depend on the "None" check.
                If release_install <> "None" AndAlso (Global_Utils.CompareFileVersion(current, release_install) = -1) Then
                    sb.Append("<button type='button' data-toggle='modal' data-target='#releaseinstall' class='btn btn-default'>Install Update...</button>")
                End If
                If (Not release_notes_url = "") Then
                    sb.Append("<button type='button' class='btn btn-default' onclick='window.open(""" & HttpUtility.JavaScriptStringEncode(release_notes_url) & """,""_blank"");'>Release Notes</button>")
                End If
                sb.Append("</div>")

                sb.Append("<div class='row mt-1 mb-1 no-gutters align-items-center'>")
                sb.Append("Latest Beta: " & HttpUtility.HtmlEncode(beta_install) & " ")
                If beta_install <> "None" Then
                    ' The beta is compared with the current version as a plain string, so any beta
                    ' that differs from the current version, even an older one, gets an install
                    ' button.
                    If current <> beta_install Then
                        sb.Append("<button type='button' data-toggle='modal' data-target='#betainstall' class='btn btn-default'>Install Beta...</button>")
                    End If
                    If (Not release_notes_url_beta = "") Then
                        sb.Append("<button type='button' class='btn btn-default' onclick='window.open(""" & HttpUtility.JavaScriptStringEncode(release_notes_url_beta) & """,""_blank"");'>Release Notes</button>")
                    End If
                End If
                sb.Append("</div>")


                Return sb.ToString

            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Applies category actions to gCategories, keyed by the "guid" parameter. Exceptions are
        ''' swallowed by empty Catch blocks, so a failure shows no message and sends no refresh.
        ''' </summary>
        Private Sub SetupCategories(ByRef state As StateObject, ByVal querystring As String)
            Dim parts As System.Collections.Specialized.NameValueCollection = Nothing

            parts = HttpUtility.ParseQueryString(querystring)


            Dim ActionVar As String = parts("action")

            Try
                Select Case ActionVar
                    Case "save_category_name"

                        Try

                            ' A missing category_name throws on Trim, and the inner Catch then
                            ' skips the navigation below.
                            Dim newcatname As String = parts("category_name").Trim()
                            If Not StringIsNullOrEmpty(newcatname) Then
                                gCategories.RenameCategoryUsingGUID(newcatname, parts("guid"))
                            End If

                            ' The browser returns to setup.html without the edit parameter even
                            ' when the new name is blank and nothing was renamed.
                            pageCommands.Add("newpage", "setup.html")

                        Catch ex As Exception
                        End Try

                    Case "edit_category_name"

                        Try

                            pageCommands.Add("newpage", "setup.html?edit=" & parts("guid"))

                        Catch ex As Exception
                        End Try

                    Case "set_image"

                        Dim catid As String = parts("guid")
                        Dim newimg As String = parts("image")
                        ' In Visual Basic, Nothing equals "", so a missing guid or image also
                        ' skips the update, and no message is shown.
                        If catid <> "" And newimg <> "" Then
                            gCategories.SetImageForCategoryByGUID(newimg, catid)
                            pageCommands.Add("REFRESH", "TRUE")
                        End If

                    Case "delete_category"

                        Dim catid As String = parts("guid")
                        If catid = "" Then
                            Exit Select
                        End If

                        gCategories.DeleteCategoryUsingGUID(catid)
                        pageCommands.Add("REFRESH", "TRUE")


                    Case "add_category"

                        Dim catname As String = parts("name")
                        ' The blank check trims the name, but the lookup and the add below use the
                        ' untrimmed name. A name already present is rejected, and an empty GUID
                        ' from the add is treated as a failure.
                        If catname Is Nothing OrElse catname.Trim = "" Then
                            pageCommands.Add("popwarningmessage", "Category name cannot be blank")
                            Exit Select
                        End If
                        If gCategories.GetCategoryByName(catname) Is Nothing Then
                            'Add this category and set default folder icon
                            Dim NewGUID As String = gCategories.AddCategoryByName(catname, "folder.svg")
                            If NewGUID = "" Then
                                pageCommands.Add("popwarningmessage", "Error adding category, does it exist?")
                            Else
                                pageCommands.Add("REFRESH", "TRUE")
                            End If
                        Else
                            'category exists
                            pageCommands.Add("popwarningmessage", "Error adding category, it already exists, pick a different name")
                        End If

                End Select
            Catch ex As Exception
            End Try

        End Sub

    End Class
End Namespace
