' Builds the data behind several web UI pages: log rows with device and event links and colour
' styles, camera lists and their capabilities, serial port choices, and installed plug-in rows
' with license and update details. It also provides time checks that limit how often updater and
' notification downloads run. All of these are shared functions on the functions class. log_page
' writes the shared StartIndex and EndIndex paging fields and reads global log settings. The
' updater helpers share last_updater_download_time, which download_updates moves forward only
' after a successful download. Most functions catch every exception and return an empty, partial
' or default result instead of throwing.
Imports clsJQuery
Imports HomeSeerAPI
Imports Microsoft.Win32
Imports Scheduler
Imports System.Web.HttpUtility

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public Class functions


        ''' <summary>
        ''' Returns one page of log rows, or every matching row when all_pages is set, starting
        ''' start entries away from the newest or oldest entry. The current sort order decides which
        ''' end is used. Any exception anywhere returns Nothing rather than an empty list, so
        ''' callers must handle Nothing.
        ''' </summary>
        Shared Function log_page(ByVal start As Integer, Optional ByVal all_pages As Boolean = False) As List(Of lentry)

            Dim out As New List(Of lentry)

            Try

                Dim data() As LogEntry = Nothing
                ' The total match count caps EndIndex, so the page bounds never run past the last
                ' entry.
                Dim tot As Integer = gLogSystem.GetDBLogDataMatchCountOnly
                StartIndex = start
                EndIndex = StartIndex + CONST_LOG_PAGE_SIZE
                If end_index() > tot Then EndIndex = tot 'last id (newest)

                ' A start of zero or less becomes -1, which is passed on as bottom_id so the query
                ' begins at the top of the log.
                If StartIndex <= 0 Then StartIndex = -1

                ' Fetches a single entry under the current order, so that its LogId can serve as
                ' the anchor that page offsets are counted from.
                data = gLogSystem.GetDBLogDataMatch(-1, -1, 1, (gLogOrderBottom = False))
                Dim top_id As Integer = data(0).LogId


                Dim bottom_id As Integer
                ' Example: with top_id 1000 and start 50, bottom_id becomes 950 when
                ' gLogOrderBottom is False and 1050 when it is True.
                If StartIndex = -1 Then
                    bottom_id = -1
                Else
                    bottom_id = top_id
                    If gLogOrderBottom = False Then
                        bottom_id = bottom_id - StartIndex
                    Else
                        bottom_id = bottom_id + StartIndex
                    End If
                End If
                ' all_pages asks for tot rows instead of CONST_LOG_PAGE_SIZE, so the whole
                ' matching log is returned from bottom_id onward.
                If all_pages Then
                    data = gLogSystem.GetDBLogDataMatch(bottom_id, -1, tot, (gLogOrderBottom = False))
                Else
                    data = gLogSystem.GetDBLogDataMatch(bottom_id, -1, CONST_LOG_PAGE_SIZE, (gLogOrderBottom = False))
                End If
                Dim l As LogEntry

                For Each l In data

                    Dim new_lentry As New lentry

                    ' The short format uses the configured stamp pattern with invariant culture.
                    ' Otherwise the general "G" pattern of the current culture is used.
                    If gLogShortTime = True Then
                        new_lentry.ltime = l.LogTime.ToString(gLogDateTimeStampFormat, System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        new_lentry.ltime = l.LogTime.ToString("G", System.Globalization.CultureInfo.CurrentCulture)
                    End If

                    new_lentry.ltype = l.LogType

                    If gDetailedLog Then
                        new_lentry.ltext = StripHTMLScript(l.LogText, False)
                    Else
                        new_lentry.ltext = StripHTMLScript(l.LogText, False)
                        new_lentry.ltext = StripHTML(l.LogText, False)
                    End If

                    ' A nonzero LogDevID turns each occurrence of the device's plain name in the
                    ' text into a link labelled with its HTML-encoded location and name. If the
                    ' lookup fails, the exception is swallowed and the text stays plain.
                    If l.LogDevID <> 0 Then
                        Try
                            Dim hsdevice As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(l.LogDevID)
                            Dim new_link As String = ""
                            ' A Parent_Root device, or one with no associated devices, links to its
                            ' own page. Any other device links to the page of its first associated device.
                            If hsdevice Is Nothing OrElse hsdevice.HSRelationship = Enums.eRelationship.Parent_Root OrElse hsdevice.HSAssociatedDevices Is Nothing OrElse hsdevice.HSAssociatedDevices.Length = 0 Then
                                new_link = "/devices.html?refnum=" & l.LogDevID.ToString
                            Else
                                new_link = "/devices.html?refnum=" & hsdevice.HSAssociatedDevices(0).ToString
                            End If

                            If Not hsdevice Is Nothing Then
                                Dim device_name As String = Scheduler.Global_Utils.DeviceName(hsdevice, False, False, True)
                                Dim loc2 As String = Scheduler.Global_Utils.DeviceName(hsdevice, True, True, False)
                                Dim link As String = "<a href='" & new_link & "'>" & HtmlEncode(loc2) & " - " & HtmlEncode(device_name) & "</a>"
                                Dim name_only As String = Scheduler.Global_Utils.DeviceName(l.LogDevID)
                                new_lentry.ltext = new_lentry.ltext.Replace(Scheduler.Global_Utils.DeviceName(l.LogDevID), link)
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    ' The same replacement is done for events. The link is skipped when the event
                    ' name is empty, since replacing an empty string would have nothing to match.
                    If l.LogEventID <> 0 Then
                        Dim event_name As String = EventName(l.LogEventID)
                        If Not StringIsNullOrEmpty(event_name) Then
                            Dim new_link As String = "/events.html?ref=" & l.LogEventID.ToString & "&subpage=event.html"
                            Dim link As String = "<a href='" & new_link & "'>" & HtmlEncode(event_name) & "</a>"
                            new_lentry.ltext = new_lentry.ltext.Replace(event_name, link)
                        End If
                    End If

                    new_lentry.lfrom = l.LogFrom

                    ' The colour checks run in order, so a later one overrides an earlier one.
                    ' Warning orange beats error red, and a stored LogStyleColor beats both. When
                    ' no colour is stored, a filter colour is used unless ApplyFilters returns
                    ' black.
                    If CheckLogError(l.LogType) Then
                        new_lentry.lstyle = "#FF0000"
                    End If
                    If CheckLogWarning(l.LogType) Then
                        new_lentry.lstyle = "#D58000"
                    End If
                    If StringIsNullOrEmpty(l.LogStyleColor) Then
                        Dim inline_style As String = gLogSystem.ApplyFilters(l)
                        If inline_style <> "#000000" Then
                            'This means there is a filter that contains this log entry. Set the style.
                            new_lentry.lstyle = inline_style
                        End If
                    Else
                        new_lentry.lstyle = l.LogStyleColor
                    End If

                    ' With no style chosen, the row defaults to black.
                    If String.IsNullOrEmpty(new_lentry.lstyle) Then new_lentry.lstyle = "#000000"

                    ' A value starting with "#" is treated as a colour. Any other value is treated
                    ' as a CSS class name.
                    If new_lentry.lstyle.StartsWith("#") Then
                        new_lentry.lstyle_is_color = True
                    ElseIf new_lentry.lstyle <> "" Then
                        new_lentry.lstyle_is_class = True
                    End If

                    out.Add(new_lentry)

                Next

                Return out

            Catch

            End Try

            Return Nothing

        End Function

        Public Shared Property camera_id As String = ""

        ''' <summary>
        ''' Returns an empty string when the Foscam access object is absent or the lookup throws.
        ''' </summary>
        Shared Function camera_id_to_name(id As String) As String
            Try
                If Scheduler.Global_Vars2.HST_Server.FoscamAccess IsNot Nothing Then
                    Return Scheduler.Global_Vars2.HST_Server.FoscamAccess.CameraName(id)
                End If
            Catch

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Looks for the camera whose CamMAC equals camid and returns its model as text. There is
        ''' no null check on FoscamAccess, so a missing object surfaces as a caught exception and
        ''' the result is an empty string.
        ''' </summary>
        Shared Function camera_id_to_model(camid As String) As String
            Try
                If Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList.Count > 0 Then
                    For Each dic_item As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList
                        Dim cd As HSPI_HSTOUCH.FoscamFinder.CamDesc = CType(dic_item.Value, HSPI_HSTOUCH.FoscamFinder.CamDesc)
                        If cd.CamMAC = camid Then
                            Return cd.CamModel.ToString
                        End If
                    Next
                End If
            Catch

            End Try
            Return ""
        End Function

        Public Shared Property camera_name As String = ""

        ''' <summary>
        ''' A Foscam camera counts only if its MAC matches and it reports pan/tilt support. Any
        ''' manual camera whose CamID matches returns True without a capability check.
        ''' </summary>
        Shared Function camera_supports_panning(camid As String) As Boolean
            Try
                If Scheduler.Global_Vars2.HST_Server.FoscamAccess IsNot Nothing AndAlso Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList.Count > 0 Then
                    For Each dic_item As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList
                        Dim cd As HSPI_HSTOUCH.FoscamFinder.CamDesc = CType(dic_item.Value, HSPI_HSTOUCH.FoscamFinder.CamDesc)
                        If cd.CamMAC = camid AndAlso cd.CamSupportsPanTilt = True Then Return True
                    Next
                End If
                For Each dic_item As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.CamList
                    Dim cdm As HSPI_HSTOUCH.ManualCamera.CamDescManual = CType(dic_item.Value, HSPI_HSTOUCH.ManualCamera.CamDescManual)
                    If cdm.CamID = camid Then Return True
                Next

            Catch

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Lists the cameras available for snapshots. An absent server or Foscam access returns an
        ''' empty list, and a mid-loop exception returns the cameras gathered so far.
        ''' </summary>
        Shared Function camera_snapshots() As List(Of cam_item)
            Dim cams As New List(Of cam_item)
            Try
                If Scheduler.Global_Vars2.HST_Server Is Nothing Then Return cams
                If Scheduler.Global_Vars2.HST_Server.FoscamAccess Is Nothing Then Return cams
                If Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList.Count > 0 Then
                    For Each dic_item As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList
                        Dim cd As HSPI_HSTOUCH.FoscamFinder.CamDesc = CType(dic_item.Value, HSPI_HSTOUCH.FoscamFinder.CamDesc)
                        Dim new_cam As New cam_item
                        new_cam.name = cd.CamName
                        new_cam.id = cd.CamMAC
                        new_cam.model = cd.CamModel
                        ' A Foscam camera is listed only if hspi_HSTouch.ini holds a non-empty
                        ' password under the Cameras section, keyed as "pass_" plus its MAC.
                        Dim pass As String = Scheduler.Global_Utils.GetSettingWithFile("", "Cameras", "pass_" & cd.CamMAC, "", "hspi_HSTouch.ini")
                        If pass <> "" Then
                            cams.Add(new_cam)
                        End If
                    Next
                End If


                ' Manual cameras are always listed, with name and id only and no model.
                For Each dic_item As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.CamList
                    Dim cdm As HSPI_HSTOUCH.ManualCamera.CamDescManual = CType(dic_item.Value, HSPI_HSTOUCH.ManualCamera.CamDescManual)
                    Dim new_cam As New cam_item
                    new_cam.name = cdm.CamName
                    new_cam.id = cdm.CamID
                    cams.Add(new_cam)
                Next

            Catch
            End Try

            Return cams

        End Function

#If False Then ' second copy of selected_plugin_search: the callers use the one in Global_UtilsVALBEDEX.PackagesEvents.vb
        Public Shared Property selected_plugin_search As String
#End If

        ''' <summary>
        ''' Returns the shared selected_plugin_search value. If reading it throws, the function
        ''' falls through and returns Nothing.
        ''' </summary>
        Shared Function selected_plugin_list() As String
            Try
                Return selected_plugin_search
            Catch

            End Try
        End Function

        ''' <summary>
        ''' True if any updater package is flagged Featured. If enumeration throws, the function
        ''' falls through to the Boolean default, False.
        ''' </summary>
        Shared Function featured_available() As Boolean
            Try
                For Each p As UpdaterV2.clsUpdaterItem In UpdaterV2.UpdaterPackages.Packages
                    If p.Featured = True Then
                        Return True
                    End If
                Next
                Return False
            Catch

            End Try
        End Function

        ''' <summary>
        ''' Notifications are due once at least 60 seconds have passed since
        ''' last_notification_download_time.
        ''' </summary>
        Shared Function notifications_needed() As Boolean

            If Date.Now.Subtract(last_notification_download_time).TotalSeconds >= 60 Then Return True

            Return False

        End Function

        ''' <summary>
        ''' Uses the same 600-second window as download_updates, so the two agree on when a download
        ''' is due.
        ''' </summary>
        Shared Function updates_needed() As Boolean

            If Date.Now.Subtract(last_updater_download_time).TotalSeconds >= 10 * 60 Then Return True

            Return False

        End Function

        ''' <summary>
        ''' Inside the 600-second window it reports success without downloading. Because the
        ''' timestamp changes only on success, a failed download is retried on the next call.
        ''' </summary>
        Shared Function download_updates() As Boolean

            If Date.Now.Subtract(last_updater_download_time).TotalSeconds < 10 * 60 Then Return True

            Dim res As Boolean = UpdaterV2.DownloadUpdates()

            If res = True Then
                'store time of last download
                last_updater_download_time = Date.Now
            End If

            Return res

        End Function

        ''' <summary>
        ''' Lists the machine's serial ports and marks the one saved for this plug-in instance. The
        ''' setting key is "COMPort_" plus the trimmed plugin name, a colon and the instance, with
        ''' "COM1" as the default. For example, plugin "Z " with an empty instance reads
        ''' "COMPort_Z:".
        ''' </summary>
        Shared Function com_ports(ByVal plugin_name As String, ByVal plugin_instance As String) As List(Of port)

            Dim PortsList As New List(Of port)
            Dim plugcom As String

            Try

                plugcom = ""

                plugcom = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "COMPort_" & plugin_name.Trim & ":" & plugin_instance, "COM1")

                For Each sPort As String In My.Computer.Ports.SerialPortNames
                    If sPort IsNot Nothing AndAlso Not String.IsNullOrEmpty(sPort.Trim) Then
                        Dim new_port As New port
                        new_port.port_name = sPort
                        ' The comparison ignores case. The port name is trimmed but the saved
                        ' value is not.
                        If sPort.Trim.ToUpper = plugcom.ToUpper Then
                            new_port.selected = True
                        End If
                        PortsList.Add(new_port)
                    End If
                Next

            Catch

            End Try

            Return PortsList

        End Function

        ''' <summary>
        ''' Returns Nothing if StripHTML throws, since the function then ends without a return
        ''' value.
        ''' </summary>
        Shared Function strip_html(ByVal html As String) As String

            Try
                Return StripHTML(html, False)
            Catch

            End Try

        End Function

        ''' <summary>
        ''' Builds one row per entry in gHSPI.TifList, with hs3index holding the list position. The
        ''' rows are sorted by Name, with Nothing names first. The sort also runs after a swallowed
        ''' exception, so a partial list is still returned in order.
        ''' </summary>
        Shared Function plugins_installed() As List(Of plug_item)
            Dim plugs As New List(Of plug_item)

            Try
                Dim tif As Scheduler.Classes.clsPlugInfo = Nothing
                For i = 0 To gHSPI.TifList.Count - 1
                    tif = gHSPI.TifList.GetByIndex(i)
                    Dim pack As UpdaterV2.clsUpdaterItem = gHSPI.GetSavedPluginConfig(tif.FileName)

                    Dim new_plug As New plug_item
                    new_plug.hs3index = i
                    new_plug.id = tif.ID
                    new_plug.Name = tif.PluginName
                    new_plug.Version = GetVersionInfo(FixPath(Scheduler.Global_Vars2.gExePath & "\" & tif.FileName))
                    If Scheduler.PluginUtil.pluginSetting.PluginIsLoadedRemotely(tif) Then
                        new_plug.LoadedRemotely = True
                    End If
                    If Scheduler.PluginUtil.pluginSetting.PluginSetToLoad(tif.PluginName, tif.InstanceName) Then
                        new_plug.Loaded = True
                    End If
                    ' Uses a non-short-circuit And, so HSCOMPort is converted even when an
                    ' instance name exists. Only instance-less entries get HasCOMPort.
                    If CBool(tif.HSCOMPort) And tif.InstanceName = "" Then new_plug.HasCOMPort = True

                    ' Entries with AccessLevel 1 are marked Included and skip the registration
                    ' lookup. The FREE case leaves License empty.
                    If tif.AccessLevel = 1 Then
                        new_plug.Included = True
                    Else
                        Select Case Scheduler.clsRegister.GetRegistrationStatus(tif.PluginName, False, False, tif.HSOwned, new_plug.id)
                            Case Enums.REGISTRATION_MODES.FREE
                            Case Enums.REGISTRATION_MODES.REGISTERED
                                new_plug.License = "Registered"
                            Case Enums.REGISTRATION_MODES.TRIAL
                                Dim id As String = tif.ID
                                ' The trial day count is looked up by ID, falling back to the
                                ' plugin name when the ID is empty.
                                If id = "" Then id = tif.PluginName
                                new_plug.License = "Trial " & Scheduler.clsRegister.DaysLeftOnTrial(id).ToString & " days left"
                            Case Enums.REGISTRATION_MODES.UNREGISTERED
                                new_plug.License = "No License"
                        End Select
                    End If

                    If new_plug.Loaded = True Then
                        new_plug.Status = WebUIInterfacesPage.PluginStatus(tif, tif.InstanceName)
                    Else
                        new_plug.Status = "Disabled"
                    End If

                    ' A plug-in counts as beta only if its saved updater config says beta and the
                    ' updater confirms that the installed version is a beta.
                    If pack IsNot Nothing Then new_plug.is_beta = UpdaterV2.IsBeta(pack)

                    If new_plug.is_beta = True Then
                        If UpdaterV2.VerifyVersionIsBeta(tif.ID, tif.PlugVersion) = False Then
                            new_plug.is_beta = False
                        End If
                    End If

                    Dim new_version_available As String = ""
                    Dim new_beta_version_available As String = ""

                    If tif.ID <> "" Then
                        new_version_available = UpdaterV2.CheckUpdateAvailable(tif.ID, tif.PlugVersion, new_plug.is_beta)
                        ' A non-beta plug-in also checks the beta channel separately, so a newer
                        ' beta can be offered alongside the regular update.
                        If new_plug.is_beta = False Then
                            'check for beta updates since we aren't a beta
                            new_beta_version_available = UpdaterV2.CheckUpdateAvailable(tif.ID, tif.PlugVersion, True)
                        End If
                    Else
                        'handle old hs3 packages that don't have IDs. This isn't recommended, but we will support it if the plugin is distributed via Updater
                        Dim updater_packages As List(Of UpdaterV2.clsUpdaterItem) = updater_get_packages(False, False)

                        If updater_packages IsNot Nothing Then

                            For Each p As UpdaterV2.clsUpdaterItem In updater_packages

                                ' Entries without an ID are matched to updater packages by
                                ' executable file name, ignoring case. Only packages with a
                                ' non-empty hs3ulinekey are considered.
                                If p.hs3ulinekey <> "" AndAlso tif.FileName.ToLower = p.EXEFile.ToLower Then
                                    new_plug.hs3ulinekey = p.hs3ulinekey
                                    new_plug.icon = p.IconFile
                                    Dim pv As String = p.Version

                                    If pv.Contains(" ") Then
                                        'Trim Version
                                        pv = pv.Substring(pv.IndexOf(" ") + 1)
                                    End If

                                    If CompareFileVersion(pv, tif.PlugVersion) = 1 Then
                                        ' A beta package is offered only to a plug-in that is
                                        ' itself beta. A non-beta package is offered to any
                                        ' plug-in.
                                        If p.beta = False OrElse (new_plug.is_beta = True AndAlso p.beta = True) Then
                                            new_version_available = p.Version

                                            new_plug.hs3ulinekey_for_update = p.hs3ulinekey
                                        End If
                                    End If

                                End If

                            Next

                        End If

                    End If

                    If new_version_available <> "" Then
                        new_plug.VersionAvailable = new_version_available
                        new_plug.UpdateAvailable = True
                    End If

                    If new_beta_version_available <> "" Then
                        new_plug.BetaVersionAvailable = new_beta_version_available
                        new_plug.BetaUpdateAvailable = True
                    End If

                    ' When no icon came from a matched package, the icon falls back first to the
                    ' updater's icon for the ID and then to a fixed default logo address.
                    If StringIsNullOrEmpty(new_plug.icon) Then
                        new_plug.icon = UpdaterV2.PlugIcon(tif.ID)
                    End If

                    If StringIsNullOrEmpty(new_plug.icon) Then
                        new_plug.icon = "http://vendor.example/updates/icons/default-logo.png"
                    End If

                    ' A single-executable multi-instance plug-in with no instance name shows "See
                    ' Plugin Config" as its instance name. A multi-executable one keeps its
                    ' instance name only when that name is set.
                    If tif.SupportsMultipleInstances Then
                        new_plug.supports_multiple_instances = True
                        If tif.SupportsMultipleInstancesSingleEXE Then
                            If tif.InstanceName <> "" Then
                                new_plug.instance_name = tif.InstanceName
                            Else
                                new_plug.instance_name = "See Plugin Config"
                            End If
                            new_plug.instance_single_exe = True
                        Else
                            new_plug.instance_single_exe = False
                            If tif.InstanceName <> "" Then new_plug.instance_name = tif.InstanceName
                        End If

                    End If

                    plugs.Add(new_plug)

                Next

            Catch

            End Try

            ' Null-safe comparison that puts rows with a Nothing Name first and orders the rest by
            ' String.CompareTo.
            plugs.Sort(Function(x, y)
                           If x.Name Is Nothing AndAlso y.Name Is Nothing Then
                               Return 0
                           ElseIf x.Name Is Nothing Then
                               Return -1
                           ElseIf y.Name Is Nothing Then
                               Return 1
                           Else
                               Return x.Name.CompareTo(y.Name)
                           End If
                       End Function)

            Return plugs

        End Function


    End Class

End Module
End Namespace
