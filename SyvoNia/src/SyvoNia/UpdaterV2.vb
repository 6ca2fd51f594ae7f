Imports System.Net
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Web_UI_Util
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports System.Threading
Imports HomeSeerAPI
Namespace SyvoNia
'''Class to control auto updating

Friend Class UpdaterV2
    ''' <summary>
    ''' Default address of the package catalog. DownloadUpdates uses it only when the "UpdaterV2URL"
    ''' setting is not set.
    ''' </summary>
    Private Const UpdaterV2URL As String = "https://updatercontrol.vendor.example/updates4/updaterv2.json"
    ''' <summary>
    ''' Shared package catalog read by every lookup below. It starts with no packages, so lookups
    ''' return "", True or Nothing until DownloadUpdates replaces it.
    ''' </summary>
    Public Shared UpdaterPackages As New clsUpdaterPackages


    ''' <summary>
    ''' One catalog entry, filled by JSON deserialization, so the field names must match the
    ''' catalog's keys. DownloadAndInstall serializes the matched entry back to disk after filling
    ''' in config_version and plugin_name.
    ''' </summary>
    Public Class clsUpdaterItem
        Public PackageName As String = ""
        Public EXEFile As String = ""
        Public ID As String = ""
        Public Version As String = ""
        Public UC As Integer
        Public ZipFile As String = ""
        Public Author As String = ""
        Public Price As String = ""
        Public IconFile As String = ""
        Public StoreURL As String = ""
        Public ReleaseNotesURL As String = ""
        Public Featured As Boolean
        Public ShortDescription As String = ""
        Public SupportURL As String = "https://helpdesk.vendor.example"
        ''' <summary>
        ''' IsBeta and IsHomeSeerInternal classify a package only through these tags.
        ''' </summary>
        Public Tags As New List(Of String)
        Public hs3ulinekey As String = ""
        Public installed As Boolean
        Public beta As Boolean
        Public config_version As String = ""
        Public plugin_name As String = ""
        Public uline As clsUpdaterLine
    End Class
    ''' <summary>
    ''' Root object of the catalog JSON: the catalog version plus the list of packages.
    ''' </summary>
    Public Class clsUpdaterPackages
        Public Version As String = "4.0.0.0"
        Public Packages As New List(Of clsUpdaterItem)
    End Class

    ''' <summary>
    ''' An updater_override.json file beside the executable takes priority over the network.
    ''' Otherwise the catalog is downloaded with the license ID and executable version appended as
    ''' query parameters. A non-empty response replaces UpdaterPackages wholesale, while an empty
    ''' one keeps the previous catalog. The function then starts the updater process and returns
    ''' True only if that process finishes within the wait limit and no exception occurred.
    ''' </summary>
    Public Shared Function DownloadUpdates() As Boolean
        'Downloads the list of available updates from the update server

        Try

            Dim wClient As New WebClient
            Dim PlugInList As String

            If IO.File.Exists(FixPath(gExePath & "\updater_override.json")) Then
                PlugInList = IO.File.ReadAllText(FixPath(gExePath & "\updater_override.json"))
                WriteMon("Warning", "Using updater override file: updater_override.json for updates!")
            Else
                PlugInList = wClient.DownloadString(GetSettingWithFile("", "Settings", "UpdaterV2URL", UpdaterV2URL, "") & "?license=" & clsRegister.GetLicenseID("valbedex").ToString & "&ver=" & EXEVersion)
            End If



            If Not PlugInList = "" Then
                Dim json_deserial_settings As New JsonSerializerSettings()

                ' TypeNameHandling.None stops the downloaded JSON from choosing which .NET types
                ' get created; the payload can only fill clsUpdaterPackages.
                json_deserial_settings.TypeNameHandling = TypeNameHandling.None
                UpdaterPackages = Newtonsoft.Json.JsonConvert.DeserializeObject(Of clsUpdaterPackages)(PlugInList, json_deserial_settings)
            End If

            ' Polls every 100 ms until the fetch flag clears or 40000 ms have passed, so the call
            ' blocks for at most about 40 seconds.
            Dim st2 As Stopwatch = New Stopwatch
            st2.Start()

            WebUIInterfaces.StartUpdaterProcess()

            Do
                Thread.Sleep(100)
            Loop Until WebUIInterfaces.UpdaterFetchInProgress = False Or st2.ElapsedMilliseconds >= 40000

            ' Still fetching means the loop ended on the timeout; False is returned even though
            ' UpdaterPackages may already hold the new catalog.
            If WebUIInterfaces.UpdaterFetchInProgress Then
                Return False
            End If

        Catch ex As Exception
            WriteMon("Error", "Unable to download plugins list from server: " & ex.Message, , , , , , ,)
            Console.WriteLine("Error downloading updates: " & ex.Message)
            If Not ex.InnerException Is Nothing Then
                Console.WriteLine("More Info: " & ex.InnerException.Message)
            End If
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The result of DownloadUpdates is ignored, so notifications are built from whatever state
    ''' plugins_installed holds. A stable update, or a beta update for a plugin already on beta,
    ''' produces a notification showing VersionAvailable. A beta update for a plugin on a released
    ''' version produces a separate notification showing BetaVersionAvailable with a backup warning.
    ''' A released plugin with both flags set gets both notifications. Any exception ends the scan
    ''' silently.
    ''' </summary>
    Public Shared Sub CheckForPluginUpdates()
        'for devices or plugin updates
        Try

            DownloadUpdates()

            For Each MyPlugin As Functions.plug_item In Functions.plugins_installed
                If MyPlugin.UpdateAvailable Or (MyPlugin.BetaUpdateAvailable And MyPlugin.is_beta) Then
                    If MyPlugin.is_beta Then
                        gNotificationManager.AddNotification(ZenmeTo.NotificationManager.NotificationCategory.Update, "Update Available for " & MyPlugin.Name, "A plugin Beta update is available for plugin " & MyPlugin.Name & "<br>Current version: " & MyPlugin.Version & "<br>New version: " & MyPlugin.VersionAvailable)
                    Else
                        gNotificationManager.AddNotification(ZenmeTo.NotificationManager.NotificationCategory.Update, "Update Available for " & MyPlugin.Name, "A plugin update is available for plugin " & MyPlugin.Name & "<br>Current version: " & MyPlugin.Version & "<br>New version: " & MyPlugin.VersionAvailable)
                    End If

                End If
                If MyPlugin.BetaUpdateAvailable And Not MyPlugin.is_beta Then
                    gNotificationManager.AddNotification(ZenmeTo.NotificationManager.NotificationCategory.Update, "Update Available for " & MyPlugin.Name, "A plugin Beta update is available for your released plugin " & MyPlugin.Name & "<br>Current version: " & MyPlugin.Version & "<br>New version: " & MyPlugin.BetaVersionAvailable & "<br>Please make sure you back up your system before applying any beta version.")
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    Public Shared Function VerifyVersionIsBeta(ByVal ID As String, ByVal PlugVersion As String) As Boolean

        Try

            For Each i In UpdaterPackages.Packages
                If Not IsHomeSeerInternal(i) Then
                    If i.ID = ID And CompareFileVersion(i.Version, PlugVersion) = 0 And i.beta = False Then Return False
                End If
            Next i

        Catch ex As Exception

        End Try

        ' If we are here, then version match is not found in beta updates so we are at the latest beta
        Return True

    End Function

    ''' <summary>
    ''' Scans entries in list order and returns the version of the first one that matches the ID, is
    ''' not internal, is allowed by the beta rule and compares newer. It is the first match, not
    ''' necessarily the highest. For example, with 1.0 installed and entries 1.1 (stable) then 1.2
    ''' (beta-tagged), both beta values return "1.1". "" means no update.
    ''' </summary>
    Public Shared Function CheckUpdateAvailable(ByVal ID As String, ByVal PlugVersion As String, beta As Boolean) As String

        Try

            For Each i In UpdaterPackages.Packages
                If Not IsHomeSeerInternal(i) Then
                    If i.ID = ID Then
                        ' Identical version strings are skipped before the numeric compare.
                        ' Beta-tagged entries count only when the caller passes beta = True.
                        If (i.Version <> PlugVersion) And ((IsBeta(i) And beta) Or (Not IsBeta(i))) Then
                            If CompareFileVersion(i.Version, PlugVersion) = 1 Then Return i.Version
                        End If

                    End If
                End If
            Next i

        Catch ex As Exception

        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Any tag that starts with "beta" after trimming and lowercasing marks the package as beta, so
    ''' " Beta-2 " qualifies. If Tags is Nothing, the exception is swallowed and the result is
    ''' False.
    ''' </summary>
    Public Shared Function IsBeta(ui As UpdaterV2.clsUpdaterItem) As Boolean
        Try
            For Each s In ui.Tags
                If s.ToLower.Trim().StartsWith("beta") Then 'This may be overkill, but should catch just about any variation of beta (beta, betas, BeTAa, etc.)
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Needs an exact match after trimming and lowercasing: "HomeSeer Internal " matches, but
    ''' "homeseer-internal" does not.
    ''' </summary>
    Public Shared Function IsHomeSeerInternal(ui As UpdaterV2.clsUpdaterItem) As Boolean
        Try
            For Each s In ui.Tags
                If s.ToLower.Trim = "homeseer internal" Then
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Unlike the update checks, this lookup includes internal packages. It returns the icon of the
    ''' first entry with the ID, or "" if there is none.
    ''' </summary>
    Public Shared Function PlugIcon(ID As String) As String


        Try

            For Each i In UpdaterPackages.Packages
                If i.ID = ID Then
                    Return i.IconFile
                End If
            Next i

        Catch ex As Exception

        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Returns the catalog's own entry object for the first ID match, so changes to it alter
    ''' UpdaterPackages. It returns Nothing when there is no match or an exception occurs.
    ''' </summary>
    Public Shared Function PlugShopItem(ID As String) As UpdaterV2.clsUpdaterItem

        Try
            For Each i In UpdaterPackages.Packages
                If i.ID = ID Then
                    Return i
                End If
            Next i

            Return Nothing

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Enabling adds the plugin to the plugin settings. Plugins with AccessLevel above 1 that are
    ''' registered must first get a license: an empty license result means success, and any other
    ''' text is returned to the caller as the error. Disabling removes the plugin. The function
    ''' returns "" on success, for an unknown ID, and after any swallowed exception.
    ''' </summary>
    Public Shared Function SetPluginState(ID As String, enable As Boolean) As String


        Try
            Dim cp As Scheduler.Classes.clsPlugInfo = gHSPI.GetCLSPlugin(ID)
            ' Plugins are re-initialized and web assemblies refreshed only when the ID resolved to
            ' a plugin.
            If cp IsNot Nothing Then
                If enable Then
                    'first check to see if it is registered:
                    If cp.AccessLevel = 1 Then
                        Try
                            PluginUtil.pluginSetting.AddPlugin(cp.PluginName, cp.InstanceName)
                        Catch ex As Exception
                        End Try
                    ElseIf cp.AccessLevel > 1 And clsRegister.GetRegistrationStatus(cp.PluginName, False, False, cp.HSOwned, cp.ID) = Enums.REGISTRATION_MODES.REGISTERED Then 'only plugins that communicate with HS need to be registered
                        Dim license As String = clsRegister.CreatePluginLicense(cp.PluginName)
                        If license = "" Then
                            Try
                                PluginUtil.pluginSetting.AddPlugin(cp.PluginName, cp.InstanceName)
                            Catch ex As Exception
                            End Try
                        Else
                            Return "There was a problem obtaining a license for this plugin: " & license
                        End If
                    Else
                        Try
                            PluginUtil.pluginSetting.AddPlugin(cp.PluginName, cp.InstanceName)
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    ' This call has no inner Try, so if it fails, the re-initialization below is
                    ' skipped.
                    PluginUtil.pluginSetting.RemovePlugin(cp.PluginName, cp.InstanceName)
                End If

                'Tell HS to recheck the plugin
                gHSPI.InitIOPlugins(True, True)
                gWebServer.UpdateASPHostAssemblies()
            End If

        Catch ex As Exception

        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Runs these steps in order: find the exact package, download or copy its zip into
    ''' Updates4\Zips, copy it into a per-version folder, unzip, install, delete both zip copies,
    ''' rediscover interfaces, then write the package record as JSON beside the executable. It
    ''' returns "" on success and error text otherwise.
    ''' </summary>
    Public Shared Function DownloadAndInstall(id As String, version As String) As String

        Try
            Dim package_found As Boolean = False
            Dim target_path As String = ""
            Dim myPackage As clsUpdaterItem = Nothing
            For Each i In UpdaterPackages.Packages
                myPackage = i
                ' Requires an exact match on both ID and version string, and UC must be 63 or 31.
                ' Without a match, myPackage would be left holding the last entry, which is why
                ' package_found guards it.
                If myPackage.ID = id And myPackage.Version = version And (myPackage.UC = 63 Or myPackage.UC = 31) Then
                    package_found = True
                    Exit For
                End If
            Next i
            If Not package_found Then
                Return "Error, package not found!"
            End If

            WriteMon(ELogType.Info, "Plugin Updater", "Plugin install for " & myPackage.PackageName & " starting...")
            ' Only the file name of ZipFile is kept, so the same path works for both remote and
            ' local sources.
            target_path = FixPath(gExePath & "\Updates4\Zips\" & IO.Path.GetFileName(myPackage.ZipFile))


            ' Download the Zipped service executable

            If myPackage.ZipFile.Contains("//") Then
                ' A ZipFile containing "//" is treated as a URL and downloaded. Anything else is
                ' copied as a local path with File.Copy, which fails if a zip of that name already
                ' exists in Zips.
                Try
                    Dim wClient As New WebClient
                    wClient.DownloadFile(myPackage.ZipFile, target_path)
                Catch ex As Exception
                    Return "Error downloading update, bad or missing zip file: " & ex.Message
                End Try
            Else
                Try
                    Console.WriteLine("source:" & IO.Path.GetFileName(target_path))
                    Console.WriteLine("dest  :" & target_path)
                    IO.File.Copy(myPackage.ZipFile, target_path)
                Catch ex As Exception
                    Return "Error copying local file: " & ex.Message
                End Try
            End If

            'Unzip Files

            Dim fileToUnZip As String = "", unZipTo As String = ""
            fileToUnZip = IO.Path.GetFileName(myPackage.ZipFile)
            unZipTo = gExePath & "\Updates4\" & myPackage.PackageName & myPackage.Version

            'create target directory if it does not exist:
            If Not IO.Directory.Exists(FixPath(gExePath & "\Updates4\" & myPackage.PackageName & myPackage.Version)) Then
                Try
                    IO.Directory.CreateDirectory(FixPath(gExePath & "\Updates4\" & myPackage.PackageName & myPackage.Version))
                Catch ex As Exception
                    WriteMon(ELogType.Error, "Plugin Updater", "Unable to create directory: " & unZipTo & " :" & ex.Message)
                    ' Returns the text "False", which is non-empty, so callers treat it as a
                    ' failure message.
                    Return CStr(False)
                End Try
            End If


            Try
                ' Removes any copy left by an earlier attempt before a fresh copy goes into the
                ' extraction folder.
                If My.Computer.FileSystem.FileExists(FixPath(unZipTo & "\" & fileToUnZip)) Then
                    IO.File.Delete(FixPath(unZipTo & "\" & fileToUnZip))
                End If

                'copy file to target directory


                If Not My.Computer.FileSystem.FileExists(FixPath(gExePath & "\Updates4\Zips\" & fileToUnZip)) Then
                    Return "Installation of package " & myPackage.PackageName & " failed.  The installation file '" & fileToUnZip & _
                           "' does not exist.  Please retry download."
                End If
                FileCopy(FixPath(gExePath & "\Updates4\Zips\" & fileToUnZip), FixPath(unZipTo & "\" & fileToUnZip))

            Catch ex As Exception
                Return "Unable to copy ZIP file " & fileToUnZip & " :" & ex.Message

            End Try
            'Unzip File
            Try
                Updater_UnZipFile(FixPath(unZipTo & "\" & fileToUnZip), "", True, True, "")

            Catch ex As Exception
                Return "Unzipping package: " & fileToUnZip & " :" & ex.Message
            End Try
            ' InstallFiles returns an empty string on success and an error message otherwise.
            Dim strError As String = UpdaterUtils.InstallFiles(unZipTo)
            If Not String.IsNullOrEmpty(strError) Then
                Return "Installation of package " & myPackage.PackageName & " failed. " & strError
            End If

            ' Remove the downloaded files (zip file and content) after successful installation 
            Try
                'remove the downloaded zip file and the copy in the extraction folder
                IO.File.Delete(FixPath(gExePath & "\Updates4\Zips\" & fileToUnZip))
                ' Failures here are ignored because the install itself has already succeeded.
                IO.File.Delete(FixPath(unZipTo & "\" & fileToUnZip))
            Catch ex As Exception

            End Try

            'Successful install, go ahead and find the interface so it can be initialized
            gHSPI.FindInterfaces(True)

            ' If the rediscovered plugin cannot be found, cp is Nothing. The next use then throws,
            ' and the outer catch reports an install error even though the files are in place.
            Dim cp As Scheduler.Classes.clsPlugInfo = gHSPI.GetCLSPlugin(myPackage.ID)

            Dim json_serial_settings As New JsonSerializerSettings()
            ' With TypeNameHandling.Auto, type names are written only where a runtime type differs
            ' from its declared type.
            json_serial_settings.TypeNameHandling = TypeNameHandling.Auto
            myPackage.config_version = "3"
            myPackage.plugin_name = cp.PluginName

            Dim plugin_update_data = JsonConvert.SerializeObject(myPackage, json_serial_settings)

            ' The record goes next to the executable, named after EXEFile with ".json" appended.
            IO.File.WriteAllText(Global_Utils.FixPath(gExePath & "\" & myPackage.EXEFile & ".json"), plugin_update_data)

            WriteMon(ELogType.Info, "Plugin Updater", "Plugin " & myPackage.PackageName & " installed successfully.")
            Return ""
        Catch ex As Exception
            Return "Error installing package: " & ex.Message
        End Try

        Return ""
    End Function

End Class
End Namespace
