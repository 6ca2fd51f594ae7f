' Holds the setup page's change handlers and its page builder. Each handler takes a setting name,
' its value and a post flag. When post is True, most handlers save the value through
' SettingsManager.setVar and then react: they restart a service, reload data, or queue
' browser-side changes. Those changes go into propertySet (enable or disable fields) or
' pageCommands (popmessage, newpage). When post is False, the email and location handlers instead
' return whether a field should be enabled, matching the states they set on post. GetPage
' assembles the admin-only tabbed setup page that these handlers serve.
Imports System.IO
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Text
Imports HomeSeerAPI
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Web
Imports System.Threading

Namespace SyvoNia
Partial Friend Class WebUISetup
    Inherits clsPageBuilder

#Region "Page Variables"

#End Region

#Region "Page Change Handlers"

    ''' <summary>
    ''' Handles every email setting, both Gmail and SMTP/POP. On post it saves the value and then
    ''' recomputes which field group is editable. Otherwise it answers, per field, whether that
    ''' field is enabled.
    ''' </summary>
    Public Function PostEmailChange(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
        If post = True Then
            ' Only the POP password is saved with the fourth setVar argument True. Every other
            ' email field passes False.
            If varName = "gPOPPassword" Then
                Call SettingsManager.setVar("Settings", varName, value, True, "")
            Else
                Call SettingsManager.setVar("Settings", varName, value, False, "")
            End If
            ' The enable/disable set is rebuilt on every post from gEmailUseGmail, whichever field
            ' changed. The Gmail pair and the thirteen SMTP/POP fields are always in opposite
            ' states.
            If gEmailUseGmail Then
                propertySet.Add("SETRESET_gGmailUser_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gGmailPass_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gSMTPServer_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gSMTPPortNumber_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gSMTPUserName_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gSMTPPassword_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gSMTPDomain_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gSMTPFrom_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gSMTPUseSSL_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gPOPServer_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gPOPPort_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gPOPUsername_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gPOPPassword_ID598385", "addattr=disabled=disabled")
            Else
                propertySet.Add("SETRESET_gGmailUser_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gGmailPass_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gSMTPServer_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gSMTPPortNumber_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gSMTPUserName_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gSMTPPassword_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gSMTPDomain_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gSMTPFrom_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gSMTPUseSSL_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gPOPServer_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gPOPPort_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gPOPUsername_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gPOPPassword_ID598385", "removeattr=disabled")
            End If
            ' Runs InitPOPClient after each saved email change, regardless of which field it was.
            gPOPMail.InitPOPClient()
            Return True
        Else

            ' This mirrors the post branch. Gmail fields report enabled only in Gmail mode, and
            ' SMTP/POP fields only outside it. Any other name reports True.
            Select Case varName
                Case "gGmailUser", "gGmailPass"
                    If gEmailUseGmail Then
                        Return True
                    Else
                        Return False
                    End If
                Case "gSMTPServer", "gSMTPPortNumber", "gSMTPUserName", "gSMTPPassword", "gSMTPDomain", "gSMTPFrom", "gSMTPUseSSL", "gPOPServer", "gPOPPort", "gPOPUsername", "gPOPPassword"
                    If gEmailUseGmail Then
                        Return False
                    Else
                        Return True
                    End If
                Case Else
                    Return True
            End Select
        End If
    End Function

    ''' <summary>
    ''' Saves a location setting, derives coordinates from a preset location, refreshes
    ''' sunrise/sunset and reloads the setup page.
    ''' </summary>
    Public Function PostLocationChange(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
        If post = True Then
            Call SettingsManager.setVar("Settings", varName, value, True, "")
            ' Reads the stored selection. If none is stored, the default text contains "manually",
            ' so the manual path applies.
            Dim s As String = GetConfigSetting("HomeSeer", "Settings", "gLocationSelection", "Manually Enter Longitude and Latitude")

            ' A selection without "manually" is read as comma-separated text. The pieces MidString
            ' returns for 3 and 4 become longitude and latitude, are cleaned by stripLatLong, and
            ' are saved.
            If Not s.ToLower.Contains("manually") Then
                gLongitude = stripLatLong(MidString(s, 3, ","))
                gLatitude = stripLatLong(MidString(s, 4, ","))
                Call SettingsManager.setVar("Settings", "gLongitude", gLongitude, True, "")
                Call SettingsManager.setVar("Settings", "gLatitude", gLatitude, True, "")
            End If
            ' The coordinate fields stay editable only for manual entry. A preset location locks
            ' them.
            If s.ToLower.Contains("manually") Then
                propertySet.Add("SETRESET_gLongitude_ID598385", "removeattr=disabled")
                propertySet.Add("SETRESET_gLatitude_ID598385", "removeattr=disabled")
            Else
                propertySet.Add("SETRESET_gLongitude_ID598385", "addattr=disabled=disabled")
                propertySet.Add("SETRESET_gLatitude_ID598385", "addattr=disabled=disabled")
            End If
            ' Sunrise and sunset are recomputed after every location post, because the coordinates
            ' may have changed.
            Call GetSunRiseSunSet()
            ' Asks the browser to reload /setup so the whole page shows the new values.
            pageCommands.Add("newpage", "/setup")
            Return True
        Else
            ' When not posting, longitude and latitude report disabled if a preset location is
            ' selected. Every other case reports True.
            If (Not GetConfigSetting("HomeSeer", "Settings", "gLocationSelection", "Manually Enter Longitude and Latitude").ToLower.Contains("manually")) And _
            (varName = "gLongitude" Or varName = "gLatitude") Then
                Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Saves the setting and starts or stops the remote service to match the new value. It returns
    ''' True whether or not post is set.
    ''' </summary>
    Public Function PostMyHomeSeerChanged(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
        If post Then
            Call SettingsManager.setVar("Settings", varName, value, True, "")
            ' CBool accepts "True"/"False" strings. A value it cannot convert throws out of this
            ' handler, because there is no Try block here.
            If CBool(value) Then
                gPISC_Ref.MyHSStartStop(True, False)
            Else
                gPISC_Ref.MyHSStartStop(False, False)
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Any post calls StartASCII, whatever the value. Exceptions are caught and ignored, so the
    ''' result is True in every path.
    ''' </summary>
    Public Function PostASCIIEnabledChanged(ByVal varname As String, ByVal value As String, ByVal post As Boolean) As Boolean
        Try
            If post Then
                gPISC_Ref.StartASCII()
            End If
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' A title change is applied by stopping the remote service, waiting two seconds, then starting
    ''' it again.
    ''' </summary>
    Public Function PostHomePageTitleChanged(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
        Try
            If post Then
                gPISC_Ref.MyHSStartStop(False, False)
                ' Blocks the request thread for the two seconds between stop and start.
                System.Threading.Thread.Sleep(2000)
                gPISC_Ref.MyHSStartStop(True, False)
            End If
        Catch ex As Exception
            ' A failure in either call is logged and shown to the user, but the handler still
            ' returns True.
            WriteMon("Error", "Restarting remote access: " & ex.Message, "", 0, "HomeSeer", 0, True)
            pageCommands.Add("popmessage", "Remote access could not be restarted: " & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Switches the configuration database. It returns False with a popup when the choice is empty,
    ''' missing, fails to load or throws. On a failed load it restores the previous database.
    ''' </summary>
    Public Function PostConfigFileChange(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
        If post Then
            ' make sure the db file is a real file
            Try
                ' Null, blank and whitespace-only values get the same message. The value is
                ' trimmed before the existence check.
                If value Is Nothing Then

                    pageCommands.Add("popmessage", "A configuration database file must be chosen.")
                    Return False

                ElseIf String.IsNullOrEmpty(value.Trim()) Then

                    pageCommands.Add("popmessage", "A configuration database file must be chosen.")
                    Return False

                ElseIf Not File.Exists(FixPath(value.Trim())) Then

                    pageCommands.Add("popmessage", "The configuration database file chosen no longer exists - please try again.")
                    Return False

                Else

                    'save off the current db so we can roll back if necessary
                    Dim oldDB As String = SettingsManager.getVar(varName)

                    ' Set var to new value
                    Call SettingsManager.setVar("Settings", varName, value, False, "")

                    ' Load up new database
                    Dim res As Boolean = HSDB.LoadConfig(gConfigFilename, False)
                    ' The previous file name from getVar is put back in gConfigFilename and
                    ' reloaded. Only its file name, without folders, is stored back into the
                    ' setting.
                    If Not res Then

                        ' could not successfully open this db file, so roll back
                        gConfigFilename = oldDB
                        HSDB.LoadConfig(gConfigFilename, False)
                        Call SettingsManager.setVar("Settings", varName, Path.GetFileName(gConfigFilename), False, "")

                        ' The popup names only the file part of the rejected choice.
                        pageCommands.Add("popmessage", "System was NOT successful in changing to the configuration database " & Path.GetFileName(FixPath(value.Trim())) & ". The previous one has been restored. Please choose another.")
                        Return False

                    End If

                End If

            Catch ex As Exception
                pageCommands.Add("popmessage", "There was an error validating the configuration database selection.  Please retry.")
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns an HTML fragment rather than a Boolean. The fragment shows licence or trial status
    ''' and ends with a Register Online button in both cases.
    ''' </summary>
    Public Function PostHSRegistrationChange(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As String
        Dim sb As New StringBuilder
        ' Only LICENSED_5_0 counts as licensed. Any other registration mode shows the trial line
        ' with its remaining days.
        If clsRegister.GetRegistrationStatus("valbedex") = HomeSeerAPI.Enums.REGISTRATION_MODES.LICENSED_5_0 Then
            sb.Append("<b>Licensed as " & clsRegister.GetHSEditionString & " (LicenseID=" & clsRegister.GetLicenseID("valbedex").ToString & ")</b>")
            ' Only the Standard edition gets the upgrade button, which opens its link in a new
            ' window.
            If clsRegister.GetHSEdition = clsRegister.editions.Standard Then
                Dim bUp As New clsJQuery.jqButton("prolink", "Upgrade to PRO", PageName, False)
                bUp.url = "http://shop.example"
                bUp.urlNewWindow = True
                sb.Append(bUp.Build())
            End If
        Else
            sb.Append("<b>Trial with " & clsRegister.DaysLeftOnTrial("valbedex").ToString & " days left</b>")
        End If
        Dim b As New clsJQuery.jqButton("registerhs3", "Register Online", PageName, False)
        sb.Append(b.Build)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Finds the icon set whose folder holds a setname.txt matching the chosen name, then copies
    ''' that folder over the status icon folder.
    ''' </summary>
    Public Function PostIconSetChanged(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
        Try
            If post = True Then
                ' copy the icon files to the selected location
                Dim srcFolder As String = ""

                ' The target folder is overwritten file by file, because CopyDirectory is called
                ' with overwrite True.
                Dim tDir As String = FixPath(gExePath & "\html\images\HomeSeer\status")
                ' Searches every subfolder of the image folder, the status folder included.
                Dim pluginDirs() As String = IO.Directory.GetDirectories(FixPath(gExePath & "\html\images\HomeSeer\"))
                For Each sPDir As String In pluginDirs
                    Dim pFiles() As String = IO.Directory.GetFiles(sPDir)
                    For Each sFile As String In pFiles
                        If IO.Path.GetFileName(sFile) = "setname.txt" Then
                            Dim setName As String = IO.File.ReadAllText(sFile)
                            If Not setName = "" Then
                                ' The comparison ignores case but not surrounding whitespace, so a
                                ' setname.txt ending in a newline will not match. The first
                                ' matching folder wins.
                                If setName.ToLower = value.ToLower Then
                                    srcFolder = sPDir
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    ' Leaves the outer loop once a match is set. Without this line, later folders
                    ' would keep being scanned.
                    If Not srcFolder = "" Then Exit For
                Next

                ' If no set matched, srcFolder is still empty and CopyDirectory fails; any exception
                ' from CopyDirectory is logged and reported instead of the cache message.
                Try
                    My.Computer.FileSystem.CopyDirectory(srcFolder, tDir, True)
                Catch copyEx As Exception
                    WriteMon("Error", "Changing icon set to " & value & ": " & copyEx.Message, "", 0, "HomeSeer", 0, True)
                    pageCommands.Add("popmessage", "The icon set could not be changed: " & copyEx.Message)
                    Return False
                End Try
                ' This cache hint appears only after a successful copy. Errors outside the copy,
                ' such as a missing image folder, are caught silently and the handler returns
                ' True.
                pageCommands.Add("popmessage", "You may need to clear your browser cache or refresh your web browser to see the new icon set")
            End If
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Takes no action. It returns True on every path.
    ''' </summary>
    Public Function PostTunnelServerSetChanged(ByVal varName As String, ByVal value As String, ByVal post As Boolean) As Boolean
        Try
            If post = True Then
                Return True
            End If
        Catch ex As Exception

        End Try
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Builds the setup page. Non-admin users get only a notice. Admins get the tab strip with the
    ''' General tab filled, a three-second auto refresh, and the AJAX update handler.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Dim stb As New System.Text.StringBuilder

        Try

            If queryString <> "" Then
                Dim parts As Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(queryString)
                ' An upload_complete=yes query currently triggers nothing.
                If parts("upload_complete") = "yes" Then


                End If
            End If

            ' reset() runs before the jQuery flags are set, so each request starts from its own
            ' flag state.
            reset()
            Me.UsesJqAll = False
            UsesjqCheckBox = True
            UsesJqColorPicker = True
            UsesJqTabs = True
            UsesjqBlockUI = True
            UsesjqFileUploader = True

            stb.Append(AddTitleBar("Setup", state.UserName, False))

            ' Check for permission into setup page - Admin only
            If CheckUserAccess(USER_GUEST) Or CheckUserAccess(USER_NORMAL) Then
                stb.Append("<b>Only Admin users can access this page</b>")
                AddBody(stb.ToString)
                ' Guest and normal users get a page containing only the notice.
                Return BuildPage()
            End If


            ' The empty errormessage and dyndialog divs are placeholders for content added in the
            ' browser.
            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd)

            stb.Append("<div id='dyndialog'>" & vbCrLf)
            stb.Append("</div>" & vbCrLf)

            stb.Append(clsPageBuilder.DivStart("contentdiv", ""))

            Try
                ' If the tab layout cannot be built, the error is logged and the page is still
                ' built without it.
                TabLayout = New SetupLayout.TabLayoutHolder
            Catch ex As Exception
                WriteMon("Error", "Building setup page tab layout: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table", Scheduler.Classes.HTML_TableAlign.NotSet, -1, -1))
            stb.Append(HTML_StartRow("", "", Scheduler.Classes.HTML_Align.NotSet, "", Scheduler.Classes.HTML_VertAlign.NotSet))
            stb.Append(HTML_StartCell("", 1, Scheduler.Classes.HTML_Align.NotSet, False, 0, "", Scheduler.Classes.HTML_VertAlign.NotSet, 0, ""))


            Dim tabs As New clsJQuery.jqTabs("setuptabs", PAGE_NAME)
            tabs.titleWidthClass = "s"
            ' Clicking a tab posts back to the page, and General opens first.
            tabs.postOnTabClick = True
            tabs.defaultTab = "General"

            For i As Integer = 0 To UBound(SetupLayout.TabList)
                Dim tab1 As New clsJQuery.Tab
                tab1.tabTitle = SetupLayout.TabList(i)
                ' Spaces in the title are replaced so the div ID has none, for example "A B"
                ' becomes "A12345B".
                tab1.tabDIVID = SetupLayout.TabList(i).Replace(" ", "12345")
                ' Only "General" receives content here. Every other listed tab is added with empty
                ' content.
                Select Case SetupLayout.TabList(i)
                    Case "General"
                        tab1.tabContent = BuildTab("General")
                End Select

                tabs.tabs.Add(tab1)
            Next
            stb.Append(tabs.Build())

            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)

            Me.RefreshIntervalMilliSeconds = 3000 ' page auto refresh

            ' Registers the AJAX post with action=update that carries field changes back to this
            ' page.
            stb.Append(AddAjaxHandlerPost("action=update", PageName))


            stb.Append(clsPageBuilder.DivEnd)

            Me.AddBody(stb.ToString)
            Return Me.BuildPage()

        Catch ex As Exception
            ' On an error the partly built HTML is returned raw, without BuildPage wrapping it.
            WriteMon("Error", "Generating setup page: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return stb.ToString
        End Try
    End Function


    Private Function BuildLabsTab() As String

    End Function

End Class
End Namespace
