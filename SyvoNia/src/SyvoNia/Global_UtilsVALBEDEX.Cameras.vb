' Gathers data for the web pages. It lists cameras (auto-discovered and manual), browses and
' prunes saved recordings in html\captures, reports user and device access, and builds the log
' colour list and the setup tabs. recordings_list is the hub for recordings: latest_recording_date
' and available_recordings_dates read the same JSON sidecar files. When recordings_list is given a
' day, it fills the shared recordings list and _video_to_play, and video_to_play later reads them.
' username_to_id and id_to_username rebuild users_list on every call. Most methods swallow
' exceptions and return an empty or default value, so pages render even when a source fails.
Option Explicit On

Imports System.Data.SQLite
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic.Logging
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Enums
Imports Scriban
Imports Scriban.Runtime

#If False Then ' Logs names clsjQGridItem, which the program doesn't hold, and this file reads no Logs
Imports Logs = System.Collections.Generic.List(Of Scheduler.clsjQGridItem)
#End If
Imports RowData = System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
Imports LogRows = System.Collections.Generic.List(Of System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)))
Imports LogColumns = System.Collections.Generic.List(Of string)
Imports System.Runtime.CompilerServices
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports System.Net.Security
Imports MimeTypes

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public Class functions

        ''' <summary>
        ''' Builds one cam per discovered Foscam entry and then one per manual camera. Manual
        ''' cameras are listed only when FoscamAccess is set, because that loop sits inside the same
        ''' If. Any exception stops the work and returns whatever was gathered so far.
        ''' </summary>
        Public Shared Function camera_list() As List(Of cam)
            Dim res As New List(Of cam)
            Try
                If HST_Server.FoscamAccess IsNot Nothing Then
                    If HST_Server.FoscamAccess.CamList.Count > 0 Then

                        Dim cdesc As HSPI_HSTOUCH.FoscamFinder.CamDesc
                        ' CamList is enumerated as DictionaryEntry pairs, and only the Value (a
                        ' CamDesc) is used, so the order follows the collection's own enumeration.
                        For Each resMap As DictionaryEntry In HST_Server.FoscamAccess.CamList
                            cdesc = CType(resMap.Value, HSPI_HSTOUCH.FoscamFinder.CamDesc)

                            Dim tc = New cam

                            tc.ismanual = False
                            tc.name = cdesc.CamName
                            tc.mac = cdesc.CamMAC
                            tc.model = cdesc.CamModel.ToString
                            tc.model_specific = cdesc.CamModelSpecific
                            tc.ip = cdesc.CamIPAdd

                            Try
                                ' The flag is read from hspi_HSTouch.ini under key myhscam_ plus
                                ' the MAC. If the stored text cannot convert to Boolean, the inner
                                ' Catch leaves the field at its default of False.
                                tc.myhscam = Convert.ToBoolean(Scheduler.Global_Utils.GetSettingWithFile("", "Cameras", "myhscam_" & cdesc.CamMAC, "False", "hspi_HSTouch.ini"))
                            Catch ex As Exception

                            End Try
                          
                            ' Credentials are looked up by MAC first and by camera name only when
                            ' the MAC key gives an empty string. A camera stored either way is
                            ' found, and the MAC entry wins when both exist.
                            tc.user = Scheduler.Global_Utils.GetSettingWithFile("", "Cameras", "user_" & cdesc.CamMAC, "", "hspi_HSTouch.ini")
                            If tc.user = "" Then
                                tc.user = Scheduler.Global_Utils.GetSettingWithFile("", "Cameras", "user_" & cdesc.CamName, "", "hspi_HSTouch.ini")
                            End If
                            tc.pass = Scheduler.Global_Utils.GetSettingWithFile("", "Cameras", "pass_" & cdesc.CamMAC, "", "hspi_HSTouch.ini")
                            If tc.pass = "" Then
                                tc.pass = Scheduler.Global_Utils.GetSettingWithFile("", "Cameras", "pass_" & cdesc.CamName, "", "hspi_HSTouch.ini")
                            End If

                            res.Add(tc)
                        Next

                    End If

                    ' The manual camera list is reloaded before every listing, so edits saved
                    ' elsewhere show up without a restart.
                    HST_Server.ManualCameraAccess.LoadCameras()

                    For z As Integer = 0 To HST_Server.ManualCameraAccess.CamList.Count - 1
                        Dim cdescm As HSPI_HSTOUCH.ManualCamera.CamDescManual
                        ' The list is read by position with GetByIndex, so z runs from 0 to Count
                        ' - 1.
                        cdescm = HST_Server.ManualCameraAccess.CamList.GetByIndex(z)
                        Dim tc = New cam
                        tc.ismanual = True
                        tc.camurl = cdescm.CamURL
                        tc.stream = cdescm.CamURLStream
                        tc.name = cdescm.CamName
                        tc.myhscam = cdescm.MyHSCam
                        ' Pan/tilt support is judged only by whether the pan-down start URL is
                        ' non-empty; the other seven pan URLs are copied as they are.
                        If cdescm.CamURLPanDownStart = "" Then
                            tc.supports_pantilt = False
                        Else
                            tc.supports_pantilt = True
                        End If
                        tc.pan_down_start = cdescm.CamURLPanDownStart
                        tc.pan_down_stop = cdescm.CamURLPanDownStop
                        tc.pan_left_start = cdescm.CamURLPanLeftStart
                        tc.pan_left_stop = cdescm.CamURLPanLeftStop
                        tc.pan_right_start = cdescm.CamURLPanRightStart
                        tc.pan_right_stop = cdescm.CamURLPanRightStop
                        tc.pan_up_start = cdescm.CamURLPanUpStart
                        tc.pan_up_stop = cdescm.CamURLPanUpStop

                        ' namehex carries the hex-encoded camera name for manual cameras only;
                        ' discovered cameras leave it unset.
                        tc.namehex = Global_Utils.EncodeHex(cdescm.CamName, Nothing)
                        res.Add(tc)
                    Next
                End If
            Catch ex As Exception
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Flat record used for both camera kinds. Discovered cameras fill mac, model, ip, user and
        ''' pass. Manual ones fill camurl, stream and the eight pan start/stop URLs, and ismanual
        ''' tells which set is meaningful.
        ''' </summary>
        Public Class cam

            Public ismanual As Boolean

            Public name As String
            Public namehex As String
            Public url As String
            Public camurl As String
            Public stream As String

            Public pan_down_start As String

            Public pan_down_stop As String

            Public pan_right_start As String

            Public pan_right_stop As String

            Public pan_up_start As String

            Public pan_up_stop As String

            Public pan_left_start As String

            Public pan_left_stop As String

            Public mac As String
            Public model As String
            Public model_specific As String
            Public ip As String
            Public user As String
            Public pass As String

            Public myhscam As Boolean
            Public supports_pantilt As Boolean

        End Class

        ''' <summary>
        ''' Returns the filename chosen by the last dated recordings_list call. If that is empty, it
        ''' falls back to the first entry of the shared recordings list, which is the newest because
        ''' recordings_list sorts by StartTime descending. It stays empty when nothing has been
        ''' loaded.
        ''' </summary>
        Public Shared Function video_to_play() As String
            If _video_to_play = "" Then
                If recordings IsNot Nothing Then
                    If recordings.Count > 0 Then
                        _video_to_play = recordings.Item(0).Filename
                    End If
                End If

            End If
            Return _video_to_play
        End Function

        ''' <summary>
        ''' Calls recordings_list with Nothing, so all kept recordings are considered and the shared
        ''' state is left alone. Element 0 is the newest after the descending sort. With no
        ''' recordings, or on any error, the current time is returned instead.
        ''' </summary>
        Public Shared Function latest_recording_date() As Date
            Try
                Dim cam As List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc) = recordings_list(Nothing)
                If cam IsNot Nothing Then
                    If cam.Count > 0 Then
                        Return cam(0).StartTime
                    End If
                End If
            Catch ex As Exception

            End Try
            Return Date.Now
        End Function

        ''' <summary>
        ''' Collects each distinct day that has a recording whose video file still exists. It
        ''' returns them as text like disable: [true,[Y,2,15],[Y,3,1]]. If the folder cannot be read
        ''' it returns disable: [].
        ''' </summary>
        Public Shared Function available_recordings_dates() As String
            Try
                Dim res As New Dictionary(Of String, String)
                Dim f2 As HSPI_HSTOUCH.FoscamFinder.FileDesc

                ' Every *.json file in html\captures is taken as a FileDesc sidecar describing one
                ' recording; the video it names is checked separately.
                Dim files As IEnumerable(Of String) = IO.Directory.EnumerateFiles(Global_Utils.FixPath(gExePath & "\html\captures"), "*.json")
                Dim st As New Newtonsoft.Json.JsonSerializerSettings()
                ' Auto type-name handling lets type hints inside the sidecar JSON choose derived
                ' types. Null and default values are skipped on read.
                st.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                st.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                st.DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Ignore

                For Each f In files
                    Try
                        ' A sidecar that fails to read or parse is skipped by the inner Catch, so
                        ' one bad file does not drop the rest.
                        f2 = Newtonsoft.Json.JsonConvert.DeserializeObject(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)(IO.File.ReadAllText(f), st)
                        If IO.File.Exists(Global_Utils.FixPath(gExePath & "\html\captures\" & f2.Filename)) Then
                            Try
                                ' The month is written one lower than the calendar month while
                                ' year and day are written as they are. For example, day 15 of
                                ' month 3 becomes [Y,2,15]. The dictionary key removes duplicates
                                ' when several recordings share a day.
                                Dim d As String = "[" & f2.StartTime.Year.ToString & "," & f2.StartTime.Month - 1.ToString & "," & f2.StartTime.Day.ToString & "]"
                                If Not res.ContainsKey(d) Then res.Add(d, d)
                            Catch ex As Exception

                            End Try

                        End If
                    Catch ex As Exception

                    End Try
                Next
                Return "disable: [true," & String.Join(",", res.Select(Function(x) x.Key)) & "]"
            Catch ex As Exception
                Return "disable: []"
            End Try
        End Function

        ''' <summary>
        ''' Returns recordings newest first, and removes those older than gMaxDaysToKeepRecordings
        ''' along the way. With sday Nothing every remaining recording is returned. Otherwise only
        ''' those on that calendar day are returned, and the shared playback state is updated. It
        ''' returns Nothing if the captures folder itself cannot be listed.
        ''' </summary>
        Public Shared Function recordings_list(ByVal sday As String) As List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
            Try
                Dim res As New List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
                Dim f2 As HSPI_HSTOUCH.FoscamFinder.FileDesc

                Dim files As IEnumerable(Of String) = IO.Directory.EnumerateFiles(Global_Utils.FixPath(gExePath & "\html\captures"), "*.json")
                Dim st As New Newtonsoft.Json.JsonSerializerSettings()
                st.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                st.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                st.DefaultValueHandling = Newtonsoft.Json.DefaultValueHandling.Ignore

                Dim dday As Date
                ' A day string that does not parse falls back to today. This only matters when
                ' sday is not Nothing, since a Nothing sday keeps every recording.
                If Date.TryParse(sday, dday) = False Then
                    dday = Date.Now
                End If
                For Each f In files
                    Try
                        f2 = Newtonsoft.Json.JsonConvert.DeserializeObject(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)(IO.File.ReadAllText(f), st)
                        Dim filename = Global_Utils.FixPath(gExePath & "\html\captures\" & f2.Filename)
                        ' Sidecars whose video file is gone are ignored, but they are not deleted
                        ' here.
                        If IO.File.Exists(filename) Then
                            Dim days_elapsed As Integer = CInt(DateTime.Now.Subtract(f2.StartTime).TotalDays)
                            ' Expiry compares fractional days. With a limit of 7, a recording from
                            ' 7.5 days ago is removed while one from 6.9 days ago is kept.
                            If DateTime.Now.Subtract(f2.StartTime).TotalDays > gMaxDaysToKeepRecordings Then
                                'older than
                                Try
                                    ' Each delete has its own Try, so a locked video still lets
                                    ' the matching .json and .jpg be tried. The sibling names come
                                    ' from swapping the .mp4 extension in the video path.
                                    IO.File.Delete(filename)
                                Catch ex As Exception

                                End Try
                                Try
                                    IO.File.Delete(filename.Replace(".mp4", ".json"))
                                Catch ex As Exception

                                End Try
                                Try
                                    IO.File.Delete(filename.Replace(".mp4", ".jpg"))
                                Catch ex As Exception

                                End Try
                                ' Expired recordings are never added to the result, even when they
                                ' fall on the requested day.
                                Continue For
                            End If


                            If sday Is Nothing Then
                                res.Add(f2)
                            Else
                                ' Year, month and day are compared one by one so the time of day
                                ' is ignored. And is not short-circuiting, but all three parts are
                                ' cheap.
                                If f2.StartTime.Year = dday.Year And f2.StartTime.Month = dday.Month And f2.StartTime.Day = dday.Day Then
                                    res.Add(f2)
                                End If
                            End If

                        End If
                    Catch ex As Exception

                    End Try
                Next

                ' Sorting newest first is what lets callers treat element 0 as the latest
                ' recording.
                res = res.OrderByDescending(Function(x) x.StartTime).ToList()
                ' Only dated calls change the shared state. An empty day clears _video_to_play and
                ' replaces recordings with an empty list, so video_to_play then returns an empty
                ' string.
                If sday IsNot Nothing Then
                    Try
                        If res.Count > 0 Then
                            _video_to_play = res.Item(0).Filename
                            recordings = res
                        Else
                            _video_to_play = ""
                            recordings = New List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
                        End If
                    Catch ex As Exception
                        _video_to_play = ""
                        recordings = New List(Of HSPI_HSTOUCH.FoscamFinder.FileDesc)
                    End Try

                End If
                Return res
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns "checked" when the user name appears, ignoring case, in the device's
        ''' pipe-separated HSUserAccess list. It returns "" otherwise. A non-numeric ref, an unknown
        ''' device or an empty list also gives "".
        ''' </summary>
        Public Shared Function user_has_access(ByVal ref As String, ByVal user As String) As String
            Try
                Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                If dv Is Nothing Then Return ""

                Dim userlist() As String = dv.HSUserAccess.Split(CChar("|"))
                For i = 0 To userlist.Length - 1
                    If userlist(i).ToLower = user.ToLower Then
                        Return "checked"
                    End If
                Next
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Like user_has_access, but an "any" entry matches every user. When CheckUserAccess
        ''' reports the isAdmin right, "checked" is returned before any device lookup, whatever ref
        ''' is.
        ''' </summary>
        Public Shared Function user_has_access_for_display(ByVal ref As String, ByVal user As String) As String
            Try
                Dim dv As Classes.DeviceClass
                If Scheduler.Global_Utils.CheckUserAccess(Users.eRights.isAdmin) Then 'admin
                    Return "checked"
                Else
                    dv = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                    If dv Is Nothing Then Return ""
                    Dim userlist() As String = dv.HSUserAccess.Split(CChar("|"))
                    For i = 0 To userlist.Length - 1
                        Dim u As String = userlist(i)
                        If u.ToLower = user.ToLower Or u.ToLower = "any" Then
                            Return "checked"
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Turns each non-null Users entry into a clsuser by testing single bits. Rights give
        ''' guest, normal, admin and local-plugin flags, and page_access gives one flag per page.
        ''' Several flags can be true at once.
        ''' </summary>
        Public Shared Function users_list() As List(Of clsuser)
            Dim res As New List(Of clsuser)
            Try
                Dim nCount As Integer
                Dim u As Users
                Dim rc As clsuser
                Dim dictEnumUsers As System.Collections.IDictionaryEnumerator = Scheduler.Global_Lists.UserList.GetEnumerator
                Dim resUser As DictionaryEntry
                Do While dictEnumUsers.MoveNext
                    resUser = CType(dictEnumUsers.Current, DictionaryEntry)
                    rc = New clsuser
                    u = CType(resUser.Value, Users)
                    If u IsNot Nothing Then
                        If (u.Rights And Users.eRights.isGuest) > 0 Then rc.isguest = True
                        If (u.Rights And Users.eRights.isNormal) > 0 Then rc.isnormal = True
                        If (u.Rights And Users.eRights.isAdmin) > 0 Then rc.isadmin = True
                        If (u.Rights And Users.eRights.useLocalHSPlugin) <> 0 Then rc.use_local = True
                        rc.name = u.username
                        rc.id = u.id
                        If (u.page_access And Users.ePAGE_ACCESS.Event_Access) <> 0 Then rc.event_access = True
                        If (u.page_access And Users.ePAGE_ACCESS.Counters_Access) <> 0 Then rc.counters_access = True
                        If (u.page_access And Users.ePAGE_ACCESS.Log_Access) <> 0 Then rc.log_access = True
                        If (u.page_access And Users.ePAGE_ACCESS.Camera_Access) <> 0 Then rc.camera_access = True
                        If (u.page_access And Users.ePAGE_ACCESS.Device_Control) <> 0 Then rc.device_control = True
                        If (u.page_access And Users.ePAGE_ACCESS.Plugin_Management) <> 0 Then rc.plugin_management = True
                        If (u.page_access And Users.ePAGE_ACCESS.Dashboard_Access) <> 0 Then rc.dashboard_access = True
                        ' index counts only the users actually added, in enumeration order. A
                        ' Nothing entry does not use up a number, so the indexes run 0, 1, 2 with
                        ' no gaps.
                        rc.index = nCount
                        res.Add(rc)
                        nCount += 1
                    End If
                Loop
            Catch ex As Exception

            End Try
            Return res
        End Function

        Public Shared Function user_access_by_page(ByVal page As Integer, ByVal user As String) As Boolean
            Return Global_Utils.CheckUserPageAccess(user, CType(page, Scheduler.Users.ePAGE_ACCESS))
        End Function

        Public Shared Function user_access_by_rights(ByVal rights As Integer, ByVal user As String) As Boolean
            Return Scheduler.Global_Utils.CheckUserAccess(rights, user)
        End Function

        Public Shared Function user_access_by_rights_by_id(ByVal rights As Integer, ByVal id As Integer) As Boolean
            Return Scheduler.Global_Utils.CheckUserAccessById(rights, id)
        End Function

        ''' <summary>
        ''' A case-insensitive name match returns that user's id. If no user matches, or on error, 0
        ''' is returned. The user list is rebuilt on each call.
        ''' </summary>
        Public Shared Function username_to_id(ByVal username As String) As Integer
            Try
                For Each u As clsuser In users_list()
                    If u.name.ToLower = username.ToLower Then Return u.id
                Next
            Catch ex As Exception

            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Returns the first user whose id matches, or "Unknown" when none does.
        ''' </summary>
        Public Shared Function id_to_username(ByVal id As Integer) As String
            Try
                For Each u As clsuser In users_list()
                    If u.id = id Then Return u.name
                Next
            Catch ex As Exception

            End Try
            Return "Unknown"
        End Function

        ''' <summary>
        ''' Copies each gLogSystem.KeyPairs entry into a logcolor. The dictionary key becomes key,
        ''' the ColorPair Filter becomes keyword, and ColorStyle becomes color_hex.
        ''' </summary>
        Public Shared Function log_colors_list() As List(Of logcolor)
            Dim res As New List(Of logcolor)
            Try
                Dim r As clsLogging.ColorPair
                Dim objDictEnumerator As System.Collections.IDictionaryEnumerator = gLogSystem.KeyPairs.GetEnumerator

                Dim resLog As DictionaryEntry
                Do While objDictEnumerator.MoveNext
                    resLog = CType(objDictEnumerator.Current, DictionaryEntry)
                    r = CType(resLog.Value, clsLogging.ColorPair)


                    Dim t = New logcolor
                    t.keyword = r.Filter
                    t.color_hex = r.ColorStyle
                    t.key = CType(resLog.Key, String)
                    res.Add(t)
                Loop
            Catch ex As Exception

            End Try
            Return res
        End Function

        ''' <summary>
        ''' Builds the nine setup tabs in a fixed order. Each tab is marked selected when its id
        ''' equals setup_tab_selected_id.
        ''' </summary>
        Public Shared Function setup_tabs() As List(Of tabitem)
            Dim res As New List(Of tabitem)
            Try
                Dim t = New tabitem
                t.name = "General"
                t.id = "general"
                ' An empty selection is set to "general" in the shared field itself, so the
                ' General tab is selected now and on later calls. An id that matches none of the
                ' nine leaves every tab unselected.
                If setup_tab_selected_id = "" Then
                    setup_tab_selected_id = "general"
                End If
                If t.id = setup_tab_selected_id Then
                    ' CStr(True) gives "True", so ToLower is needed to produce the "true"/"false"
                    ' text stored in selected.
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)


                t = New tabitem
                t.name = "Users"
                t.id = "users"
                If t.id = setup_tab_selected_id Then
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)

                t = New tabitem
                t.name = "Categories"
                t.id = "categories"
                If t.id = setup_tab_selected_id Then
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)

                t = New tabitem
                t.name = "Network"
                t.id = "network"
                If t.id = setup_tab_selected_id Then
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)

                t = New tabitem
                t.name = "Email"
                t.id = "email"
                If t.id = setup_tab_selected_id Then
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)

                t = New tabitem
                t.name = "Cameras"
                t.id = "cameras"
                If t.id = setup_tab_selected_id Then
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)

                t = New tabitem
                t.name = "Voice"
                t.id = "voice"
                If t.id = setup_tab_selected_id Then
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)

                t = New tabitem
                t.name = "Custom"
                t.id = "custom"
                If t.id = setup_tab_selected_id Then
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)

                t = New tabitem
                t.name = "Labs"
                t.id = "labs"
                If t.id = setup_tab_selected_id Then
                    t.selected = CStr(True).ToLower
                Else
                    t.selected = CStr(False).ToLower
                End If
                res.Add(t)


            Catch ex As Exception

            End Try
            ' The list holds all nine tabs unless an exception cut the building short.
            Return res
        End Function

    End Class

End Module

End Namespace
