Imports Scheduler
Imports Scheduler.Classes
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Devices.Controls
Imports ZenmeTo.Devices

Namespace SyvoNia
''' <summary>
''' Shared functions that answer JSON API requests by returning JSON text. They cover device status
''' and control, events, counters, settings, images, cameras, session details and Alexa smart-home
''' messages. Most failures are caught and returned as a small object with a Response field rather
''' than thrown. Devices are looked up in DeviceListSync under the key "K" followed by the reference
''' number.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsJSON
#Region "Public JSON Api Methods"
    ''' <summary>
    ''' Turns the direction text into a camera action and asks the HSTouch server's camera access
    ''' object to run it for camid. It returns an empty string, not JSON, when there is no server or
    ''' no camera access. Otherwise it returns an OK object or an error object, depending on the
    ''' boolean that PanCamera returns.
    ''' </summary>
    Public Shared Function PanCamera(ByVal parts As Specialized.NameValueCollection) As String
        ' Declared without an initializer, so a direction that matches no case leaves this at the
        ' enum's zero value, and that value is still passed to PanCamera below.
        Dim command As HSPI_HSTOUCH.FoscamFinder.CameraActions
        Try
            Dim direction As String = parts("direction")
            Dim camid As String = parts("camid")

            'Left, Right, Up, Down
            Dim hstServer As HSPI_HSTOUCH.HSTServer = CType(HST_Server, HSPI_HSTOUCH.HSTServer)
            ' Without the server object there is nothing to send the command to, so the caller
            ' gets an empty string instead of a JSON reply.
            If hstServer Is Nothing Then Return ""
            If hstServer.FoscamAccess Is Nothing Then Return ""
            ' Matching is exact and case-sensitive. "leftstart" selects PAN_LEFT_START, but
            ' "LeftStart" matches no case and falls through with the default command.
            Select Case direction
                Case "upstart"
                    command = HSPI_HSTOUCH.FoscamFinder.CameraActions.PAN_UP_START
                Case "upstop"
                    command = HSPI_HSTOUCH.FoscamFinder.CameraActions.PAN_UP_STOP
                Case "downstart"
                    command = HSPI_HSTOUCH.FoscamFinder.CameraActions.PAN_DOWN_START
                Case "downstop"
                    command = HSPI_HSTOUCH.FoscamFinder.CameraActions.PAN_DOWN_STOP
                Case "leftstart"
                    command = HSPI_HSTOUCH.FoscamFinder.CameraActions.PAN_LEFT_START
                Case "leftstop"
                    command = HSPI_HSTOUCH.FoscamFinder.CameraActions.PAN_LEFT_STOP
                Case "rightstart"
                    command = HSPI_HSTOUCH.FoscamFinder.CameraActions.PAN_RIGHT_START
                Case "rightstop"
                    command = HSPI_HSTOUCH.FoscamFinder.CameraActions.PAN_RIGHT_STOP
            End Select

            ' PanCamera's boolean result alone decides between the OK reply and the "No Pan
            ' Command Set" error. Exceptions are handled separately by the Catch below.
            If hstServer.FoscamAccess.PanCamera(command, camid) Then
                Return "{ ""Response"":""OK"" }"
            Else
                Return "{ ""Response"":""Error, No Pan Command Set"" }"
            End If
        Catch ex As Exception
            ' Any exception is logged to the monitor and then turned into an error object, so the
            ' HTTP caller still receives JSON text.
            Global_Utils.WriteMon("Error", "Error panning camera from JSON request: " & ex.Message)
            Return "{ ""Response"":""Error, panning camera from JSON request"" }"
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Holds, for each client id (sguid), when that client last polled JSONGetDevicesChanged. It is
    ''' shared by all requests, so a concurrent dictionary is used. The stored DeviceChangeInfo
    ''' objects are updated in place on each poll rather than replaced.
    ''' </summary>
    Private Shared DeviceChangeList As New concurrent.ConcurrentDictionary(Of String, DeviceChangeInfo)
    ''' <summary>
    ''' Returns the refs of devices the user may see whose last change is newer than this client's
    ''' previous poll, then records the time of this poll. An empty sguid, or the first poll from a
    ''' new sguid, leaves dtlastchange at DateTime.MinValue, so every accessible device is listed.
    ''' Example: a client polls at 10:00 and a device changes at 10:01; the poll at 10:02 lists that
    ''' ref and moves the client's mark to 10:02.
    ''' </summary>
    Public Shared Function JSONGetDevicesChanged(ByVal sguid As String, ByVal quser As String) As String
        ' A missing id is treated as empty so that ContainsKey and the comparisons below never
        ' receive Nothing.
        If sguid Is Nothing Then sguid = ""
        ' Limits memory use. Once more than 1000 clients are tracked, all of them are forgotten,
        ' so each client's next poll lists every device again.
        If DeviceChangeList.Count > 1000 Then
            DeviceChangeList.Clear()
        End If
        Dim dtlastchange As DateTime
        Dim dcinfo As DeviceChangeInfo
        ' For a known client, changes are measured from its previous poll time, which is read
        ' before being overwritten below.
        If DeviceChangeList.ContainsKey(sguid) Then
            dcinfo = DeviceChangeList(sguid)
            dtlastchange = dcinfo.dtLastRequest
        Else
            ' Only non-empty ids are stored. An empty id never gets an entry, and in that case
            ' dcinfo stays Nothing.
            If sguid <> "" Then
                dcinfo = New DeviceChangeInfo
                DeviceChangeList.TryAdd(sguid, dcinfo)
            End If
        End If
        ' The new time is stored before the device scan. A change that lands between this line and
        ' the scan can therefore be reported both now and on the next poll, but it is not skipped.
        If sguid <> "" Then
            dcinfo.dtLastRequest = Date.Now
            dcinfo.sguid = sguid
        End If

        Dim dvc As New DevicesChanged()
        Dim DE As DictionaryEntry
        Dim pcDev As DeviceClass
        ' Walks every device in DeviceListSync. A device is added only if CheckUserHasAccess
        ' allows quser and its HSLast_Change is strictly later than the stored time.
        Dim ienum As IDictionaryEnumerator = DeviceListSync.GetEnumerator
        While ienum.MoveNext
            DE = ienum.Current
            pcDev = CType(DE.Value, DeviceClass)
            If CheckUserHasAccess(quser, pcDev.HSUserAccess) Then
                If pcDev.HSLast_Change > dtlastchange Then
                    dvc.refs.Add(pcDev.HSRef)
                End If
            End If
        End While

        Dim as2 As New JavaScriptSerializer()
        ' Raises the serializer's output limit to 50,000,000 characters. JavaScriptSerializer
        ' throws when its output exceeds MaxJsonLength, and a long refs list could otherwise go
        ' past the default limit.
        as2.MaxJsonLength = 50000000
        Return as2.Serialize(dvc)
    End Function
    ''' <summary>
    ''' Configures one discovered camera, identified by its MAC address in camera_id. It saves the
    ''' name, credentials and pan/tilt flag to hspi_HSTouch.ini, and can change the camera's admin
    ''' password over HTTP. It then sends timezone and device-name commands to the camera. Only
    ''' users with admin or normal rights get past the first check. The reply is ok once a matching
    ''' camera is found, even if a later HTTP step fails and is logged.
    ''' </summary>
    Public Shared Function JSONPostconfigurecamera(ByVal dict As Dictionary(Of String, Object), ByVal user As String, ByVal pass As String) As String
        ' Non-short-circuit Or, so both rights checks run. Either one being true is enough.
        If CheckUserAccess(USER_ADMIN, user) Or CheckUserAccess(USER_NORMAL, user) Then
            Dim CameraID As String = ""
            ' Each field is read only when its key is present. An absent key leaves the empty
            ' default, which the required-field check below then rejects.
            If dict.ContainsKey("camera_id") Then
                CameraID = CType(dict("camera_id"), String)
            End If
            Dim CameraName As String = ""
            If dict.ContainsKey("camera_name") Then
                CameraName = CType(dict("camera_name"), String)
            End If
            Dim cameraUsername As String = ""
            If dict.ContainsKey("username") Then
                cameraUsername = CType(dict("username"), String)
            End If
            Dim Camerapassword As String = ""
            If dict.ContainsKey("password") Then
                Camerapassword = CType(dict("password"), String)
            End If
            ' Without the key this stays False, and "False" is still written to the ini file as
            ' the pan/tilt setting.
            Dim supports_controls As Boolean
            If dict.ContainsKey("supports_controls") Then
                supports_controls = Convert.ToBoolean(dict("supports_controls"))
            End If
            ' An empty value means the password is kept. The same variable later holds the
            ' password the camera accepts for the remaining requests.
            Dim newpassword As String = ""
            If dict.ContainsKey("newpassword") Then
                newpassword = CType(dict("newpassword"), String)
            End If

            ' All four required values must be non-empty before anything is saved or sent. If any
            ' is missing, nothing is written.
            If CameraID = "" Or CameraName = "" Or cameraUsername = "" Or Camerapassword = "" Then Return "{ ""Response"":""Error, missing parameter"" }"

            'get the camera ip
            Dim pc As Boolean
            ' The camera list lives on the HSTouch server. With no server, no camera access or an
            ' empty list, pc stays False and the reply is "camera not found".
            If HST_Server Is Nothing = False Then
                If HST_Server.FoscamAccess Is Nothing = False Then
                    If HST_Server.FoscamAccess.CamList.Count > 0 Then
                        Dim de As DictionaryEntry
                        Dim foc As HSPI_HSTOUCH.FoscamFinder.CamDesc
                        ' CamList is enumerated as DictionaryEntry pairs whose values are camera
                        ' descriptors. The match compares the descriptor's MAC with camera_id
                        ' exactly.
                        For Each de In HST_Server.FoscamAccess.CamList
                            foc = CType(de.Value, HSPI_HSTOUCH.FoscamFinder.CamDesc)
                            If foc.CamMAC = CameraID Then
                                ' Renames the in-memory descriptor at once. The persisted name
                                ' override is written only after the loop, and only if pc is True.
                                foc.CamName = CameraName
                                'save settings
                                SaveSettingWithFile("Cameras", "user_" & foc.CamMAC, cameraUsername, "hspi_HSTouch.ini")
                                ' Settings are stored per camera in the Cameras section, under
                                ' keys made of the prefixes user_, pass_ and pantiltsupport_
                                ' followed by the MAC.
                                SaveSettingWithFile("Cameras", "pass_" & foc.CamMAC, Camerapassword, "hspi_HSTouch.ini")
                                SaveSettingWithFile("Cameras", "pantiltsupport_" & foc.CamMAC, supports_controls.ToString, "hspi_HSTouch.ini")

                                ' Marks the camera as found before any network call. A failure in
                                ' the HTTP steps below therefore does not change the final ok
                                ' reply.
                                pc = True

                                Dim wClient As Net.WebClient
                                ' Runs only when a new password was supplied. The request that
                                ' changes the admin password authenticates with the current
                                ' password, since the camera does not know the new one yet.
                                If Global_Utils.StringIsNullOrEmpty(newpassword) = False Then
                                    'set the password
                                    wClient = New Net.WebClient()
                                    wClient.Credentials = New Net.NetworkCredential(cameraUsername, Camerapassword)
                                    wClient.Headers.Add(System.Net.HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                                    Try
                                        wClient.DownloadString("http://" & foc.CamIPAdd & "/hy-cgi/user.cgi?cmd=edituser&at_username=admin&at_newpassword=" & newpassword & "&at_newrolename=admin&at_userid=1")
                                        ' pass_ is overwritten only after the camera accepted the
                                        ' change, so a failed request leaves the stored password
                                        ' matching what the camera still uses.
                                        SaveSettingWithFile("Cameras", "pass_" & foc.CamMAC, newpassword, "hspi_HSTouch.ini")
                                    Catch ex As Exception
                                        Global_Utils.WriteMon("Error", "Attempting to set password to camera: " & ex.Message)
                                        ' Continue For abandons this camera's remaining steps and
                                        ' resumes scanning the list. pc is already True, so the
                                        ' reply stays ok.
                                        Continue For
                                    End Try
                                End If

                                ' From here on newpassword holds whichever password the camera now
                                ' accepts: the new one if it was changed, otherwise the original.
                                If newpassword = "" Then
                                    newpassword = Camerapassword
                                End If

                                Dim timezone As Integer
                                ' Maps the host's whole-hour UTC offset to the camera's zone index
                                ' using the table below; for example, offset -5 gives 15. The
                                ' offset is taken for DateTime's default value (midnight, 1
                                ' January of year 1), not for the current moment. .Hours drops any
                                ' minutes, so +5:30 is treated as 5. Offsets outside -12 to 13
                                ' match no case and leave timezone at 0.
                                Select Case System.TimeZone.CurrentTimeZone.GetUtcOffset(New DateTime()).Hours
                                    Case -12
                                        timezone = 1    'Baker Island Time (BIT), UTC -12
                                    Case -11
                                        timezone = 2    'Samoa Standard Time
                                    Case -10
                                        timezone = 3    'Hawaii-Aleutian Standard Time, UTC -10
                                    Case -9
                                        timezone = 4    'Alaska Standard Time, UTC -9
                                    Case -8
                                        timezone = 5    'Pacific Standard Time, UTC -8
                                    Case -7
                                        timezone = 6    'Pacific Daylight Time, UTC -7
                                    Case -6
                                        timezone = 9    'Central Standard Time, UTC -6
                                    Case -5
                                        timezone = 15   'Panama Standard Time
                                    Case -4
                                        timezone = 18   'Atlantic Standard Time
                                    Case -3
                                        timezone = 20   'Argentina Time
                                    Case -2
                                        timezone = 24   'South Georgia/South Sandwich time
                                    Case -1
                                        timezone = 26   'Cape Verde Time
                                    Case 0
                                        timezone = 28   'Greenwich Mean Time (GMT), UTC +0 (Europe, meteorological)
                                    Case 1
                                        timezone = 30   'Central European Time (Europe)
                                    Case 2
                                        timezone = 35   'Eastern European Time (Europe)
                                    Case 3
                                        timezone = 42   'Eastern African Time, Further-Eastern Europe Time
                                    Case 4
                                        timezone = 47   'Azerbaijan Standard Time
                                    Case 5
                                        timezone = 52   'Pakistan Standard Time
                                    Case 6
                                        timezone = 55   'Bangladesh Standard Time
                                    Case 7
                                        timezone = 59   'Indochina Time
                                    Case 8
                                        timezone = 61   'Singapore standard time
                                    Case 9
                                        timezone = 66   'Japan Standard Time
                                    Case 10
                                        timezone = 70   'Australian Eastern Standard Time for areas that do not observe daylight saving time
                                    Case 11
                                        timezone = 75   'Vanuatu Time
                                    Case 12
                                        timezone = 76   'New Zealand Standard Time, UTC +12
                                    Case 13
                                        timezone = 79   'Phoenix Island Time
                                End Select

                                ' Each request uses a new WebClient, now authenticated with the
                                ' password the camera accepts after any change above.
                                wClient = New Net.WebClient()
                                wClient.Credentials = New Net.NetworkCredential(cameraUsername, newpassword)
                                wClient.Headers.Add(System.Net.HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                                Dim d As DateTime = DateTime.Now
                                Dim timeval As String = d.ToString("yyyy-MM-dd;HH:mm:ss")
                                Try
                                    ' Sends only the zone index. If the request fails, the error
                                    ' is logged and the loop moves to the next camera entry,
                                    ' skipping the rename below.
                                    wClient.DownloadString("http://" & foc.CamIPAdd & "/hy-cgi/device.cgi?cmd=setsystime&timezone=" & timezone.ToString)
                                Catch ex As Exception
                                    Global_Utils.WriteMon("Error", "Attempting to set timezone to camera: " & ex.Message)
                                    Continue For
                                End Try

                                ' CameraName was already required to be non-empty above, so the
                                ' rename request is attempted whenever this point is reached.
                                If Global_Utils.StringIsNullOrEmpty(CameraName) = False Then
                                    wClient = New Net.WebClient()
                                    wClient.Credentials = New Net.NetworkCredential(cameraUsername, newpassword)
                                    wClient.Headers.Add(System.Net.HttpRequestHeader.UserAgent, "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)")
                                    Try
                                        wClient.DownloadString("http://" & foc.CamIPAdd & "/hy-cgi/device.cgi?cmd=chgdevicename&devname=" & CameraName)
                                    Catch ex As Exception
                                        Global_Utils.WriteMon("Error", "Attempting to set camera name to camera: " & ex.Message)
                                        Continue For
                                    End Try
                                End If
                                ' Stops scanning once the first matching camera has gone through
                                ' every step without an HTTP failure.
                                Exit For

                            End If
                        Next
                    End If
                End If
            End If
            ' The name override is keyed by camera_id as received. It is written only when some
            ' camera entry matched.
            If pc Then      'we are done here.
                'save settings
                SaveSettingWithFile("Cameras", "NameOverRide_" & CameraID, CameraName, "hspi_HSTouch.ini")
                Return "{ ""Response"":""ok"" }"
            Else
                Return "{ ""Response"":""Error, camera not found"" }"
            End If
        Else
            Return "{ ""Response"":""Error, user does not have access"" }"
        End If
    End Function
    ''' <summary>
    ''' Builds the session description for a user: program version, location order and labels, and a
    ''' permission block. The permission block holds the user's raw rights, event access, and
    ''' whether cameras may be added. An empty user skips the user lookup. The result is serialized
    ''' with Json.NET, and an exception message is embedded in the error reply.
    ''' </summary>
    Public Shared Function getsessionconfig(ByVal state As StateObject, ByVal user As String) As String
        Try
            Dim up As New clsJSON.CLSPermissions
            Dim sess As New clsJSON.CLSSession
            Dim pcuser As Users = Nothing
            sess.username = user
            ' Case-insensitive name scan that stops at the first match. user_permissions_valid
            ' tells the client that user_permissions was actually filled from a user record.
            If user <> "" Then
                Dim de As DictionaryEntry
                Dim enumer As IDictionaryEnumerator = UserList.GetEnumerator()
                While enumer.MoveNext
                    de = enumer.Current
                    pcuser = CType(de.Value, Users)
                    If pcuser.username.ToLower = user.ToLower Then
                        up.user_permissions = pcuser.Rights
                        up.user_permissions_valid = True
                        Exit While
                    End If
                End While
            End If

            ' Uses the same event rule as the event endpoints, so an empty user name also receives
            ' eventAccess.
            If CheckUserHasEventsAccess(user) Then
                up.eventAccess = True
            End If

            'cameraAdd
            up.cameraAdd = False
            ' With an empty user no scan ran and pcuser is Nothing, so anonymous sessions never
            ' get cameraAdd. Otherwise the admin bit of Rights decides.
            If pcuser IsNot Nothing Then
                If pcuser.Rights And USER_ADMIN Then
                    up.cameraAdd = True
                End If
            End If

            ' The remaining fields copy global settings: file version, whether location 1 is shown
            ' first, both location labels, and whether location 2 is used.
            sess.hsVersion = GetAssemblyFileVersion()
            sess.isLocation1First = bLocationFirst
            sess.location1Label = gLocLabel
            sess.location2Label = gLocLabel2
            sess.useLocation2 = bUseLocation2
            sess.userPermissions = up
            Dim js As New JsonSerializerSettings
            js.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat
            Return JsonConvert.SerializeObject(sess, js)
        Catch ex As Exception
            Return "{ ""Response"":""error, getting session info:" & ex.Message & """ }"
        End Try
    End Function
    ''' <summary>
    ''' Takes a comma-separated list of image paths relative to the html folder and returns each
    ''' existing file as Base64, paired with the path exactly as requested. Empty items, missing
    ''' files and paths that resolve outside the html folder are skipped silently. The reply can
    ''' therefore be shorter than the request, and it is not an error. Example:
    ''' "/images/a.png,,b.png" looks up html\images\a.png and html\b.png.
    ''' </summary>
    Public Shared Function JSONGetImages(ByVal statusimages As String) As String
        Try
            Dim sta() As String = statusimages.Split(",")
            Dim ilist As New ImageList
            For Each s As String In sta
                If s <> "" Then
                    Dim si As New StatusImage
                    si.path = s
                    ' Strips one leading slash or backslash so the path joins onto html\ cleanly.
                    ' si.path keeps the original text, so the client can match replies to its own
                    ' request strings.
                    If s.StartsWith("\") Or s.StartsWith("/") Then s = s.Substring(1)
                    Dim serverpath As String = Global_Utils.FixPath(gExePath & "\html\" & s)
                    ' The folder check resolves the full path first. A relative path that climbs
                    ' out with ".." is rejected before any bytes are read.
                    If IsInsideHtmlFolder(serverpath) AndAlso IO.File.Exists(serverpath) Then
                        Dim rBytes As Byte()
                        rBytes = IO.File.ReadAllBytes(serverpath)
                        si.base64Image = Convert.ToBase64String(rBytes)
                        ilist.Images.Add(si)
                    End If
                End If
            Next
            Dim as2 As New JavaScriptSerializer()
            as2.MaxJsonLength = 50000000
            Return as2.Serialize(ilist)
        Catch ex As Exception
            Return "{ ""Response"":""error, getting images:" & ex.Message & """ }"
        End Try
    End Function
    ''' <summary>
    ''' Sets one public property of a device by reflection. The value is converted by its text:
    ''' "true" or "false" in any case becomes Boolean, numeric text becomes Int32, and anything else
    ''' is passed unchanged. Each write is tried first with a one-element index argument and then
    ''' with no index. A successful write commits device status immediately. property_value is used
    ''' late-bound, so text is expected here.
    ''' </summary>
    Public Shared Function JSONSetDeviceProperty(ByVal devref As String, ByVal property_name As String, ByVal property_value As Object) As String
        ' Non-short-circuit And, so all three conditions are evaluated. Any failed condition, or
        ' an unknown device ref, ends at the invalid-parameters reply at the bottom.
        If devref <> "" And property_name IsNot Nothing And property_value IsNot Nothing Then
            Dim dv As DeviceClass = GetDeviceByRef(Convert.ToInt32(devref))
            If dv IsNot Nothing Then
                Try
                    ' Looks up a public property of the device type by exact, case-sensitive name.
                    ' No match returns the "property name is not available" reply without touching
                    ' the device.
                    Dim prop As Reflection.PropertyInfo = GetType(Scheduler.Classes.DeviceClass).GetProperty(property_name)
                    If prop IsNot Nothing Then
                        ' The value's text chooses the conversion. Example: "TRUE" becomes Boolean
                        ' True, "42" becomes Int32 42, and "Kitchen" is written as the string
                        ' itself.
                        If property_value.ToLower() = "false" Or property_value.ToLower = "true" Then
                            Try
                                prop.SetValue(dv, Convert.ToBoolean(property_value), New Object() {Nothing})     'works with methods and standard properties
                            Catch exx As Exception
                                Try
                                    prop.SetValue(dv, Convert.ToBoolean(property_value), Nothing)      'works with extended properties
                                Catch ex As Exception
                                    ' Both write attempts failed. The message reported is the one
                                    ' from the first attempt (exx), not from the fallback.
                                    Return "{ ""Response"":""error, setting device property:" & exx.Message & """ }"
                                End Try

                            End Try
                        ElseIf IsNumeric(property_value) Then
                            Try
                                prop.SetValue(dv, Convert.ToInt32(property_value), New Object() {Nothing})     'works with methods and standard properties
                            Catch exx As Exception
                                Try
                                    prop.SetValue(dv, Convert.ToInt32(property_value), Nothing)      'works with extended properties
                                Catch ex As Exception
                                    Return "{ ""Response"":""error, setting device property:" & exx.Message & """ }"
                                End Try
                            End Try
                        Else        'a string
                            Try
                                prop.SetValue(dv, property_value, New Object() {Nothing})     'works with methods and standard properties
                            Catch exx As Exception
                                Try
                                    prop.SetValue(dv, property_value, Nothing)      'works with extended properties
                                Catch ex As Exception
                                    Return "{ ""Response"":""error, setting device property:" & exx.Message & """ }"
                                End Try
                            End Try
                        End If
                        ' Reached only after one of the writes above succeeded, so the changed
                        ' device is committed before ok is returned.
                        CommitDeviceStatusNow()
                        Return "{ ""Response"":""ok"" }"
                    Else
                        Return "{ ""Response"":""error, property name is not available"" }"
                    End If

                Catch ex As Exception
                    Return "{ ""Response"":""error, setting device property:" & ex.Message & """ }"
                End Try
            End If
        End If
        Return "{ ""Response"":""Error, invalid parameters"" }"
    End Function
    ''' <summary>
    ''' Returns a single file from the html folder as Base64 inside a Response object. It uses the
    ''' same leading-separator stripping and folder containment check as JSONGetImages. A path
    ''' outside the folder gets the same "file not found" reply as a missing file.
    ''' </summary>
    Public Shared Function JSONGetImage(ByVal reqpath As String) As String
        Dim sdata As String = ""
        Try
            If reqpath.StartsWith("\") Or reqpath.StartsWith("/") Then reqpath = reqpath.Substring(1)
            Dim serverpath As String = Global_Utils.FixPath(gExePath & "\html\" & reqpath)
            If IsInsideHtmlFolder(serverpath) AndAlso IO.File.Exists(serverpath) Then
                sdata = Convert.ToBase64String(IO.File.ReadAllBytes(serverpath))
                Return "{ ""Response"":""ok"",""FileBase64"":""" & sdata & """ }"
            End If
            Return "{ ""Response"":""Error, file not found"" }"
        Catch ex As Exception
            Return "{ ""Response"":""Error, Exception: " & ex.Message & """ }"
        End Try
    End Function
    ''' <summary>
    ''' SetLocationsList fills sorted lists of the locations the user can see. The reply carries the
    ''' value lists of l1 and l2, in their sort order, as location1 and location2. Any exception is
    ''' swallowed and answered with the generic locations error.
    ''' </summary>
    Public Shared Function JSONGetLocations(ByVal user As String) As String
        Try
            Dim l1 As New SortedList
            Dim l2 As New SortedList
            Dim l12 As New SortedList
            SetLocationsList(l1, l2, l12, user, False)
            Dim lc As New locations
            Dim olist As IList = l2.GetValueList()
            lc.location2 = olist
            Dim tlist As IList = l1.GetValueList()
            lc.location1 = tlist

            Dim as2 As New JavaScriptSerializer()
            Return as2.Serialize(lc)
        Catch ex As Exception

        End Try
        Return "{ ""Response"":""Error, getting locations"" }"
    End Function
    ''' <summary>
    ''' Returns one setting wrapped as {"Value": ...}. The name "licenseid", in any case, is
    ''' answered from the registration class instead of the settings store. A null name throws on
    ''' ToLower and gets the "Bad parameter" reply.
    ''' </summary>
    Public Shared Function JSONGetSetting(ByVal pname As String) As String
        Try
            If pname.ToLower = "licenseid" Then Return "{ ""Value"":""" & clsRegister.GetLicenseID("valbedex") & """ }"
            Dim us As String = CStr(SettingsManager.getVar(pname))
            Return "{ ""Value"":""" & us & """ }"
        Catch ex As Exception
            Return "{ ""Response"":""Error, Bad parameter"" }"
        End Try
    End Function
    ''' <summary>
    ''' Hands the phrase to the speech engine for the given host, which defaults to empty when
    ''' Nothing. It answers ok once speakdev returns. source only labels the debug log line and
    ''' becomes "Not Specified" when empty.
    ''' </summary>
    Public Shared Function JSONSpeak(ByVal phrase As String, ByVal host As String, ByVal source As String) As String
        If host Is Nothing Then host = ""
        If source = "" Then source = "Not Specified"
        ' Logging happens only when the DEBUG_JSON bit is set in the gDebug mask.
        If (gDebug And DEBUG_JSON) = DEBUG_JSON Then Global_Utils.WriteMon("Info", "Speaking from JSON, source=" & source)
        gSpeech.speakdev(0, phrase, False, host, True, True)
        Return "{ ""Response"":""ok"" }"
    End Function

    ''' <summary>
    ''' Returns the counter whose name matches counter_name, case-insensitively, or every counter
    ''' when counter_name is "all". A name that matches nothing gives an empty Counters list, not an
    ''' error. Only a null counter array from EventManager produces the error reply.
    ''' </summary>
    Public Shared Function JSONGetCounter(ByVal counter_name As String) As String
        Dim tlcs As New TopLevelCounters
        If counter_name Is Nothing Then counter_name = ""
        Dim c As counter_data
        Dim cs As clsCOUNTER() = EventManager.GetCounters
        If cs IsNot Nothing Then
            If cs.Count > 0 Then
                For Each ccc As clsCOUNTER In cs
                    If ccc IsNot Nothing Then
                        If (counter_name.ToLower = "all") Or (ccc.CounterName.ToLower = counter_name.ToLower) Then
                            c = New counter_data
                            c.name = ccc.CounterName
                            c.value = ccc.Value
                            tlcs.Counters.Add(c)
                        End If
                    End If
                Next
            End If

            Dim as2 As New JavaScriptSerializer()
            Return as2.Serialize(tlcs)
        End If
        Return "{ ""Response"":""Error, getting counters"" }"
    End Function
    ''' <summary>
    ''' Decides event access. An empty user name is allowed. A named user is allowed if found
    ''' case-insensitively in UserList and holding either the admin right or the Event_Access page
    ''' flag. An unknown user, or any exception during the scan, gives False.
    ''' </summary>
    Private Shared Function CheckUserHasEventsAccess(ByVal user As String) As Boolean
        Try
            Dim bUserCanAccess As Boolean
            If user <> "" Then
                Dim de As DictionaryEntry
                Dim ienum As IDictionaryEnumerator = UserList.GetEnumerator
                While ienum.MoveNext
                    de = ienum.Current
                    Dim pcDev As Users = CType(de.Value, Users)
                    If pcDev.username.ToLower = user.ToLower Then
                        If pcDev.Rights And USER_ADMIN Then
                            bUserCanAccess = True
                        ElseIf pcDev.page_access And Users.ePAGE_ACCESS.Event_Access Then
                            bUserCanAccess = True
                        End If
                        Exit While
                    End If
                End While
            Else
                bUserCanAccess = True
            End If
            Return bUserCanAccess
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds the event entries appended by JSONGetDeviceAll. Here voice_command_enabled also
    ''' requires event access for the user and, when source is given, the event's matching Echo or
    ''' Google flag. Entries come out in the SortedList's key order of group then name. An unknown
    ''' user or any exception yields an empty or partial list rather than an error.
    ''' </summary>
    Private Shared Function GetEvents(group_name As String, voice_only As Boolean, source As String, user As String) As ArrayList
        Dim events As New ArrayList
        Try
            ' Without a known user the caller still gets a list object, just an empty one, so its
            ' Events field stays present.
            If Not Global_Utils.CheckUserOnlyExists(user) Then Return events
            Dim cv As List(Of EventClass) = EventManager.GetEvents(-1, "All Types")
            Dim sl As New SortedList
            If cv IsNot Nothing Then
                For Each ev As EventClass In cv
                    ' The lowercased group is compared with group_name as given, so group_name
                    ' must already be lower case to match anything other than "all".
                    If group_name = "all" Or ev.EvGroup.Group.ToLower = group_name Then
                        ' Keys join group, Chr(2) and name so the SortedList orders by group and
                        ' then name. Two events with the same group and name make Add throw, and
                        ' the outer Catch then returns the list still empty.
                        sl.Add(ev.EvGroup.Group & Chr(2) & ev.Name, ev)
                    End If
                Next
                Dim de As DictionaryEntry
                For Each de In sl
                    Dim cv1 As EventClass = de.Value
                    If cv1 IsNot Nothing Then
                        Try
                            Dim ec As New event_control
                            If cv1.EvGroup Is Nothing Then
                                ec.Group = ""
                            Else
                                ec.Group = cv1.EvGroup.Group
                            End If
                            ec.Name = cv1.Name
                            ec.id = cv1.evRef
                            ec.voice_command = cv1.VoiceCommand
                            Dim bEnabeld As Boolean = False
                            ' An event counts as voice-enabled only with its voice-command flag
                            ' set and event access for the user. With source "echosh" or "google"
                            ' (any case), the matching per-service flag is also required. Any
                            ' other non-empty source never enables it, while an empty source skips
                            ' the service check.
                            If cv1.MiscCheck(Classes.evMISC.EnableVoiceCommand) And CheckUserHasEventsAccess(user) Then
                                If source <> "" Then
                                    If cv1.MiscCheck(Classes.evMISC.IsEchoEnabled) And (source.ToLower = "echosh") Then
                                        bEnabeld = True
                                    End If
                                    If cv1.MiscCheck(Classes.evMISC.IsGoogleEnabled) And (source.ToLower = "google") Then
                                        bEnabeld = True
                                    End If
                                Else
                                    bEnabeld = True
                                End If
                            End If
                            If bEnabeld Then
                                ec.voice_command_enabled = True
                            Else
                                ec.voice_command_enabled = False
                            End If
                            Try
                                ' voice_only keeps only events that came out enabled. Otherwise
                                ' every event is returned, with the flag set to match.
                                If voice_only Then
                                    If bEnabeld Then events.Add(ec)
                                Else
                                    events.Add(ec)
                                End If
                            Catch
                            End Try
                        Catch
                        End Try
                    End If
                Next
            End If
        Catch
        End Try
        Return events
    End Function
    ''' <summary>
    ''' Lists events for group_name (Nothing means "all"), ordered by group then name, each with id,
    ''' group, name and voice command. voice_command_enabled here reflects only the event's own
    ''' voice-command flag. A user without event access gets an empty Events list, not an error.
    ''' </summary>
    Public Shared Function JSONGetEvents(ByVal group_name As String, ByVal voice_only As Boolean, ByVal source As String, ByVal user As String) As String
        Dim tle As New TopLevelEvents
        If group_name Is Nothing Then group_name = "all"
        Try
            If CheckUserHasEventsAccess(user) Then
                Dim cv As List(Of EventClass) = EventManager.GetEvents(-1, "All Types")
                Dim sl As New SortedList
                If cv IsNot Nothing Then
                    For Each ev As EventClass In cv
                        ' Uses the same lowercase group match and group-plus-Chr(2)-plus-name sort
                        ' key as GetEvents, with the same effect of duplicate names on Add.
                        If group_name = "all" Or ev.EvGroup.Group.ToLower = group_name Then
                            sl.Add(ev.EvGroup.Group & Chr(2) & ev.Name, ev)
                        End If
                    Next
                    Dim de As DictionaryEntry
                    For Each de In sl
                        Dim cv1 As EventClass = de.Value
                        If cv1 IsNot Nothing Then
                            Try
                                Dim ec As New event_control
                                If cv1.EvGroup Is Nothing Then
                                    ec.Group = ""
                                Else
                                    ec.Group = cv1.EvGroup.Group
                                End If
                                ec.Name = cv1.Name
                                ec.id = cv1.evRef
                                ec.voice_command = cv1.VoiceCommand
                                If cv1.MiscCheck(Classes.evMISC.EnableVoiceCommand) Then
                                    ec.voice_command_enabled = True
                                Else
                                    ec.voice_command_enabled = False
                                End If
                                Try
                                    If voice_only Then
                                        If cv1.MiscCheck(Classes.evMISC.EnableVoiceCommand) Then
                                            tle.Events.Add(ec)
                                        End If
                                    Else
                                        tle.Events.Add(ec)
                                    End If
                                Catch
                                End Try
                            Catch
                            End Try
                        End If
                    Next
                End If
            End If
            Dim as2 As New JavaScriptSerializer()
            as2.MaxJsonLength = 50000000
            Return as2.Serialize(tle)
        Catch ex As Exception
            WriteMon("Error", "In JSON request getting events: " & ex.Message)
        End Try
        Return "{ ""Response"":""Error, getting events"" }"
    End Function
    ''' <summary>
    ''' Queues a manual trigger for one event. A non-empty id selects the event by reference number.
    ''' Otherwise it matches by name, and also by group when group_name is given, both
    ''' case-insensitively. The first match is passed to TriggerEvalEnqueue with the current time
    ''' and ok is returned. No match, or any exception, gives the "running event" error.
    ''' </summary>
    Public Shared Function JSONRunEvent(ByVal group_name As String, ByVal event_name As String, ByVal id As String, ByVal source As String, ByVal user As String) As String
        Dim tle As New TopLevelEvents
        ' Access is checked before anything else. An empty user passes this check, as
        ' CheckUserHasEventsAccess allows it.
        If CheckUserHasEventsAccess(user) = False Then
            WriteMon(ELogType.Warning, "Cloud", "An attempt was made to run the event with ID " & id & " but the user " & user & " is not a user on this system. Add the user in setup.")
            Return "{ ""Response"":""Error, user does not have access"" }"
        End If
        If event_name Is Nothing Then event_name = ""
        If group_name Is Nothing Then group_name = ""
        Try
            Dim cv As List(Of EventClass) = EventManager.GetEvents(-1, "All Types")
            If cv IsNot Nothing Then
                For Each ev As EventClass In cv
                    If id <> "" Then
                        ' Convert.ToInt32 throws on non-numeric id text, and the empty Catch below
                        ' turns that into the generic error reply.
                        If ev.evRef = Convert.ToInt32(id) Then
                            Dim tv As New clsEventTriggerEval_MANUAL
                            tv.evRef = ev.evRef
                            tv.TimeVal = Now()
                            If (gDebug And DEBUG_JSON) = DEBUG_JSON Then WriteMon("Info", "Running event " & ev.Name & " from JSON, source= " & source)
                            ' The reply does not wait on anything from TriggerEvalEnqueue. ok
                            ' means the trigger record was handed over.
                            TriggerEvalEnqueue(tv, False)
                            Return "{ ""Response"":""ok"" }"
                        End If
                    Else
                        ' With an empty group_name any group is accepted, so the first event with
                        ' that name in EventManager's list order is the one triggered.
                        If (ev.EvGroup.Group.ToLower = group_name.ToLower Or group_name = "") AndAlso ev.Name.ToLower = event_name.ToLower Then

                            Dim tv As New clsEventTriggerEval_MANUAL
                            tv.evRef = ev.evRef
                            tv.TimeVal = Now()
                            If source = "" Then source = "Not Specified"
                            If (gDebug And DEBUG_JSON) = DEBUG_JSON Then WriteMon("Info", "Running event " & ev.Name & " from JSON, source= " & source)
                            TriggerEvalEnqueue(tv, False)
                            Return "{ ""Response"":""ok"" }"
                        End If
                    End If
                Next
            End If
        Catch
        End Try
        Return "{ ""Response"":""Error, running event"" }"
    End Function
    ''' <summary>
    ''' Writes a device's value and/or string directly, not through its controls, according to which
    ''' of the two the caller says were given. The value is parsed with ParseDouble and applied with
    ''' SetDevValue. The string becomes the new device string and is committed at once. Only a
    ''' denied user gets an error; an empty ref, an unknown device or any exception still answers
    ''' ok.
    ''' </summary>
    Public Shared Function JSONSetDeviceStatus(ByVal sRef As String, ByVal svalue As String, ByVal strvalue As String, ByVal source As String, ByVal user As String, ByVal pass As String, ByVal value_given As Boolean, ByVal string_given As Boolean) As String
        Try
            If sRef <> "" Then
                Dim dv As DeviceClass = CType(DeviceListSync.Item("K" & sRef), DeviceClass)
                If dv IsNot Nothing Then
                    If Not CheckUserHasAccess(user, dv.HSUserAccess) Then
                        Return "{ ""Response"":""Error, controlling device, user does not have access to device"" }"
                    End If
                    If value_given Then
                        Dim nDblvalue As Double = ParseDouble(svalue)
                        SetDevValue(dv, nDblvalue, True)
                    End If
                    If string_given Then
                        ' The literal here is two double-quote characters. A client that sends ""
                        ' as the string gets the device string cleared.
                        If strvalue = """""" Then strvalue = ""
                        dv.NewDevString = strvalue
                        dv.ChangedValueORString = True
                        CommitDeviceStatusNow()
                    End If
                End If
            End If

        Catch
        End Try
        Return "{ ""Response"":""ok"" }"
    End Function
    ''' <summary>
    ''' Controls every device in a comma-separated ref list by control use (for example Dim) rather
    ''' than by value. Standalone and unset devices are tried directly. Other devices try the ref
    ''' itself and then each associated device until one has a matching control. bFoundPair reflects
    ''' the last ref processed. error_string, once set by any failed send, is returned instead of
    ''' ok.
    ''' </summary>
    Public Shared Function JSONDeviceControlByControlUse(ByVal sref As String, ByVal controluse As EControlUse, ByVal control_value As Integer, ByVal control_string As String) As String
        Dim bFoundPair As Boolean = False
        Dim error_string As String = ""
        Try
            Dim sr() As String = sref.Split(",")
            For Each sd As String In sr
                Dim dv As DeviceClass = CType(DeviceListSync.Item("K" & sd), DeviceClass)
                If dv IsNot Nothing Then
                    If dv.HSRelationship = Enums.eRelationship.Standalone Or dv.HSRelationship = Enums.eRelationship.Not_Set Then
                        ' Standalone or unset relationship: there is no family to search, so only
                        ' this device's own controls are considered.
                        bFoundPair = ControlDeviceByControlUse(Convert.ToInt32(sd), controluse, control_value, control_string, error_string)
                    Else
                        'do the root first
                        bFoundPair = ControlDeviceByControlUse(dv.HSRef, controluse, control_value, control_string, error_string)
                        ' The device itself had no control with this use, so associated devices
                        ' are tried in list order and the first one that has such a control ends
                        ' the search.
                        If bFoundPair = False Then
                            'try all the children
                            If dv.HSAssociatedDevices IsNot Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                                For Each sdnum As Integer In dv.HSAssociatedDevices
                                    Try
                                        bFoundPair = ControlDeviceByControlUse(sdnum, controluse, control_value, control_string, error_string)
                                        If bFoundPair Then Exit For
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Console.WriteLine("error in JSONDeviceControlByControlUse: " & ex.Message)
            WriteMon(ELogType.Warning, "HomeSeer", "Error in JSONDeviceControlByControlUse: " & ex.Message)
        End Try
        ' A control was found and sent but the handler did not answer 1, so the error text set by
        ' ControlDeviceByControlUse is returned.
        If bFoundPair Then
            If error_string <> "" Then
                Return error_string
            Else
                Return "{ ""Response"":""ok"" }"
            End If
        Else
            Return "{ ""Response"":""Error, control not found"" }"
        End If
    End Function
    ''' <summary>
    ''' Finds the device's first control whose use equals controluse, converts control_value into
    ''' that control's units, and sends it through CAPIControlHandler. Returns True when such a
    ''' control exists, even if sending fails; a send failure is reported through the ByRef
    ''' error_string. NotSpecified never matches. An exception is logged and the function returns
    ''' False.
    ''' </summary>
    Private Shared Function ControlDeviceByControlUse(ByVal ref As Integer, ByVal controluse As EControlUse, ByVal control_value As Integer, ByVal control_string As String, ByRef error_string As String) As Boolean
        Try
            Dim controles As List(Of CAPI.CAPIControl)
            Dim dv As DeviceClass = CType(DeviceListSync.Item("K" & ref.ToString), DeviceClass)
            controles = CAPIGetAllControls(dv, True)
            For Each control As CAPI.CAPIControl In controles
                ' CInt on both sides compares two different enum types by their numeric values.
                If CInt(control.ControlUse) = CInt(controluse) And controluse <> EControlUse.NotSpecified Then
                    ControlDeviceByControlUse = True
                    Dim current_value As Double = dv.HSdevValue
                    Select Case controluse
                        Case EControlUse.[Dim], EControlUse.DimFan, EControlUse.Volume
                            ' control_value is a percentage mapped into the control's range. With
                            ' range 0 to 99, 50 gives 0.5 × 99 + 0 = 49.5. A range starting below
                            ' zero leaves the control's value unchanged.
                            If control.Range.RangeStart >= 0 Then
                                Try
                                    control.ControlValue = ((control_value) / 100) * (control.Range.RangeEnd - control.Range.RangeStart) + control.Range.RangeStart
                                Catch
                                End Try
                            End If
                        Case EControlUse.HeatSetPoint, EControlUse.CoolSetPoint
                            ' With the global Fahrenheit scale the value goes through
                            ' Convert_C_to_F and is rounded to a whole number. Otherwise it is
                            ' sent as received.
                            If gGlobalTempScaleF Then
                                control.ControlValue = Math.Round(Convert_C_to_F(control_value, ""))
                            Else
                                control.ControlValue = control_value
                            End If
                        Case EControlUse.ColorControl
                            control.ControlString = control_string
                        Case EControlUse.ColorTemperature
                            'convert from percent to percent that the pair is using.
                            Try
                                ' Same percentage mapping as Dim, but converted to an integer and
                                ' applied whatever the range start. Example: range 2700 to 6500
                                ' with 25 gives 0.25 × 3800 + 2700 = 3650.
                                control.ControlValue = Convert.ToInt32(((control_value) / 100) * (control.Range.RangeEnd - control.Range.RangeStart) + control.Range.RangeStart)
                            Catch
                            End Try
                        Case EControlUse.Position
                            ' Position is sent as the raw number with no range scaling.
                            control.ControlValue = control_value
                    End Select

                    Dim response As HomeSeerAPI.CAPI.CAPIControlResponse = CAPIControlHandler(control)
                    ' Any handler response other than 1 counts as failure. The function still
                    ' returns True because a matching control existed.
                    If response <> 1 Then
                        error_string = "{ ""Response"":""Error, controlling device"" }"
                    End If
                    ' Only the first control with this use is sent, even if the device has
                    ' several.
                    Exit For
                End If
            Next

            Return ControlDeviceByControlUse
        Catch ex As Exception
            WriteMon(ELogType.Warning, "HomeSeer", "Error in ControlDeviceByControlUse: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Controls a device by the value of one of its controls. ParseDouble reads value,
    ''' GetDeviceCAPIControlMatch picks the control for that value, and CAPIControlHandler sends it.
    ''' On success the reply is this device's status from JSONGetDeviceStatus, not a plain ok.
    ''' Before that it either waits up to 5 seconds for the device value to reach the request or
    ''' waits until ExecQ is empty.
    ''' </summary>
    Public Shared Function JSONDeviceControlByValue(ByVal sRef As String, ByVal value As String, ByVal source As String, ByVal user As String, ByVal pass As String, ByVal waitfordevicechange As Boolean) As String
        ' Default reply for an empty ref: the bare word "error", not a JSON object.
        Dim returnstring As String = "error"

        Try
            If sRef <> "" Then
                Dim nvalue As Double = ParseDouble(value)
                Dim dv As DeviceClass = CType(DeviceListSync.Item("K" & sRef), DeviceClass)
                If dv IsNot Nothing Then
                    If Not CheckUserHasAccess(user, dv.HSUserAccess) Then
                        Return "{ ""Response"":""Error, controlling device, user does not have access to device"" }"
                    End If
                    Dim control As CAPI.CAPIControl = GetDeviceCAPIControlMatch(dv, nvalue)
                    If control IsNot Nothing Then
                        control.ControlValue = nvalue
                        If source = "" Then source = "Not Specified"
                        If (gDebug And DEBUG_JSON) = DEBUG_JSON Then WriteMon("Info", "Controling device " & dv.HSName & " from JSON, source=" & source)
                        Dim response As HomeSeerAPI.CAPI.CAPIControlResponse = CAPIControlHandler(control)
                        If response <> 1 Then
                            returnstring = "{ ""Response"":""Error, controlling device"" }"
                        Else
                            If waitfordevicechange Then
                                Dim sw As New Stopwatch
                                sw.Start()
                                ' Polls HSdevValue continuously, with no sleep, until it equals
                                ' the requested value or 5000 ms pass. Either way the current
                                ' status is returned, so a timeout is not reported separately.
                                Do
                                    If dv.HSdevValue = nvalue Then Exit Do
                                Loop While sw.ElapsedMilliseconds < 5000
                            Else
                                ' Without the device wait, it checks every 10 ms until ExecQ.Count
                                ' reaches zero before reading the status.
                                Do
                                    Threading.Thread.Sleep(10)
                                Loop While ExecQ.Count > 0
                            End If
                            ' Returns status for just this ref, with no location filter and every
                            ' optional flag off, so the reply has the flat device format.
                            Return JSONGetDeviceStatus(sRef, "", "", False, user, pass, False, False, False, False, "")
                        End If
                    Else
                        WriteMon("Warning", "JSON controldevicebyvalue ref " & sRef & " value " & nvalue.ToString & " not found")
                        returnstring = "{ ""Response"":""Error, controlling device, value not found"" }"
                    End If
                Else
                    WriteMon("Warning", "JSON controldevicebyvalue ref " & sRef & " not found")
                    returnstring = "{ ""Response"":""Error, controlling device, not found"" }"
                End If
            End If
        Catch ex As Exception
            WriteMon("Warning", "JSON controldevicebyvalue caused an error: " & ex.Message)
            Return "{ ""Response"":""Error, controlling device"" }"
        End Try
        Return returnstring

    End Function
    ''' <summary>
    ''' Like JSONDeviceControlByValue, but the control is chosen by its label and sent with the
    ''' value already stored on that control. The optional wait compares the device value with the
    ''' control's value for up to 5 seconds. When not waiting, the status is read immediately,
    ''' without the queue wait used by the value variant.
    ''' </summary>
    Public Shared Function JSONDeviceControlByLabel(ByVal sRef As String, ByVal sLabel As String, ByVal source As String, ByVal user As String, ByVal pass As String, ByVal waitfordevicechange As Boolean) As String
        Dim returnstring As String = "{ ""Response"":""Error, controlling device by label"" }"
        Try
            If sRef <> "" Then
                Dim dv As DeviceClass = CType(DeviceListSync.Item("K" & sRef), DeviceClass)
                If Not CheckUserHasAccess(user, dv.HSUserAccess) Then
                    Return "{ ""Response"":""Error, controlling device by label, user does not have access to device"" }"
                End If
                If dv IsNot Nothing Then
                    ' The match uses the label text; the three remaining arguments are passed
                    ' empty.
                    Dim control As CAPI.CAPIControl = GetDeviceCAPIControlMatch(dv, sLabel, "", "", "")
                    If control IsNot Nothing Then
                        If source = "" Then source = "Not Specified"
                        If (gDebug And DEBUG_JSON) = DEBUG_JSON Then WriteMon("Info", "Controling device " & dv.HSName & " from JSON, source=" & source)
                        Dim response As HomeSeerAPI.CAPI.CAPIControlResponse = CAPIControlHandler(control)
                        If response <> 1 Then
                            returnstring = "{ ""Response"":""Error, controlling device"" }"
                        Else
                            If waitfordevicechange Then
                                Dim sw As New Stopwatch
                                sw.Start()
                                Do
                                    If dv.HSdevValue = control.ControlValue Then Exit Do
                                Loop While sw.ElapsedMilliseconds < 5000
                            End If
                            Return JSONGetDeviceStatus(sRef, "", "", False, user, pass, False, False, False, False, "")
                        End If
                    Else
                        WriteMon("Warning", "JSON controldevicebyvalue ref " & sRef & " value/label " & sLabel & " not found")
                        returnstring = "{ ""Response"":""Error, controlling device, value/label not found"" }"
                    End If
                End If
            End If
        Catch ex As Exception
            returnstring = "{ ""Response"":""Error, controlling device"" }"
        End Try
        Return returnstring

    End Function
    ''' <summary>
    ''' Picks a control by its position in the device's control list, sets both its value and its
    ''' string, and sends it. The optional wait ends when the device value equals the sent value or
    ''' differs from the value read before sending, with a 5-second cap. waitfordevicechange arrives
    ''' as text and is read with CBool, so both "True" and "1" enable it.
    ''' </summary>
    Public Shared Function JSONDeviceControlByCCIndex(ByVal sRef As String, ByVal sString As String, ByVal sValue As String, ByVal sCCIndex As String, ByVal source As String, ByVal user As String, ByVal pass As String, ByVal waitfordevicechange As String) As String
        Dim index As Integer = Convert.ToInt32(sCCIndex)
        Dim returnstring As String = "{ ""Response"":""Error, controlling device by index"" }"
        Try
            If sRef <> "" Then
                Dim dv As DeviceClass = CType(DeviceListSync.Item("K" & sRef), DeviceClass)
                If dv IsNot Nothing Then
                    If Not CheckUserHasAccess(user, dv.HSUserAccess) Then
                        Return "{ ""Response"":""Error, controlling device by index, user does not have access to device"" }"
                    End If
                    Dim CAPIControls As List(Of CAPI.CAPIControl) = CAPIGetAllControls(dv, False)
                    If CAPIControls IsNot Nothing Then
                        ' The index is zero-based. An index past the end makes the list indexer
                        ' throw, and the Catch below returns the exception text in the error
                        ' object.
                        Dim control As CAPI.CAPIControl = CAPIControls(index)
                        If control IsNot Nothing Then
                            ' Captured before sending so the wait below can also stop on any
                            ' change, not only on an exact match with the sent value.
                            Dim sngCurrentValue As Double = dv.HSdevValue
                            ' sValue must be integer text. For example, "50.5" makes
                            ' Convert.ToInt32 throw, which becomes an error reply carrying the
                            ' exception message.
                            control.ControlValue = Convert.ToInt32(sValue)
                            control.ControlString = sString
                            Console.WriteLine("CONTROL STRING FROM JSON: " & sString)

                            If source = "" Then source = "Not Specified"
                            If (gDebug And DEBUG_JSON) = DEBUG_JSON Then WriteMon("Info", "Controling device " & dv.HSName & " from JSON, source=" & source)
                            Dim response As HomeSeerAPI.CAPI.CAPIControlResponse = CAPIControlHandler(control)
                            If response <> 1 Then
                                Return "{ ""Response"":""Error, controlling device: CAPIControl Failed"" }"
                            Else
                                If CBool(waitfordevicechange) Then
                                    Dim sw As New Stopwatch
                                    sw.Reset()
                                    sw.Start()
                                    Do
                                        If (dv.HSdevValue = control.ControlValue) Or (dv.HSdevValue <> sngCurrentValue) Then Exit Do
                                    Loop While sw.ElapsedMilliseconds < 5000
                                End If
                                Return JSONGetDeviceStatus(sRef, "", "", False, user, pass, False, False, False, False, "")
                            End If
                        Else
                            WriteMon("Warning", "JSON controldevicebyvalue ref " & sRef & " value/index " & index.ToString & " not found")
                            returnstring = "{ ""Response"":""Error, controlling device, value/index not found"" }"
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Return "{ ""Response"":""Error, controlling device: " & ex.Message & """ }"
        End Try
        Return returnstring

    End Function

    ''' <summary>
    ''' Lists devices with their controls. For explicit refs, each accessible device with at least
    ''' one control is included, and a single result is sent as a bare device object unless
    ''' return_array_always is set. For "all", every accessible device is sorted by location and
    ''' name, and roots without controls are dropped. Each remaining device's controls are filtered
    ''' to controluse unless it is NotSpecified; a device is kept even if the filter leaves it no
    ''' controls.
    ''' </summary>
    Public Shared Function JSONGetControl(ByVal sRef As String, ByVal controluse As EControlUse, ByVal user As String, ByVal pass As String, ByVal return_array_always As Boolean) As String
        Dim top As New TopLevel
        Dim s As String = ""
        top.TempFormatF = gGlobalTempScaleF

        If sRef Is Nothing Then sRef = "all"
        Try
            If sRef <> "all" Then
                Dim sr() As String = sRef.Split(",")
                For Each sd As String In sr
                    Dim dv As DeviceClass = CType(DeviceListSync.Item("K" & sd), DeviceClass)
                    If dv IsNot Nothing Then
                        If CheckUserHasAccess(user, dv.HSUserAccess) Then
                            If dv IsNot Nothing Then
                                ' Devices whose value/status pairs include no control pairs are
                                ' left out of the explicit-ref reply entirely.
                                If dv.VSPairs.CountControl > 0 Then
                                    Dim cc As New device_control
                                    cc.ref = dv.HSRef
                                    cc.name = dv.HSName
                                    cc.location = dv.HSLocation
                                    cc.location2 = dv.HSLocation2
                                    cc.voice_command = dv.HSVoiceCommand
                                    Dim controles As List(Of CAPI.CAPIControl) = CAPIGetAllControls(dv, True)
                                    For Each pair As CAPI.CAPIControl In controles
                                        cc.ControlPairs.Add(pair)
                                    Next
                                    top.Devices.Add(cc)
                                End If
                            End If
                        End If
                    End If
                Next
                ' One match without return_array_always is serialized as the device itself rather
                ' than the wrapper, so the client gets an object instead of a Devices array.
                If top.Devices.Count = 1 And Not return_array_always Then
                    s = New JavaScriptSerializer().Serialize(top.Devices(0))
                Else
                    s = New JavaScriptSerializer().Serialize(top)
                End If

            Else
                Dim sl As New SortedList
                Dim s1 As String = ""
                Dim ienum As IDictionaryEnumerator = DeviceListSync.GetEnumerator
                While ienum.MoveNext
                    Dim de As DictionaryEntry = ienum.Current
                    Dim dv As DeviceClass = CType(de.Value, DeviceClass)
                    If dv IsNot Nothing AndAlso CheckUserHasAccess(user, dv.HSUserAccess) Then
                        ' Sort key is the two locations in the configured order, then name, with
                        ' the ref appended to keep same-named devices apart. A key collision makes
                        ' Add throw, and the empty Catch then leaves that device out.
                        If bLocationFirst Then
                            s1 = dv.HSLocation & " " & dv.HSLocation2 & " " & dv.HSName & dv.HSRef.ToString
                        Else
                            s1 = dv.HSLocation2 & " " & dv.HSLocation & " " & dv.HSName & dv.HSRef.ToString
                        End If
                        Try
                            sl.Add(s1, dv)
                        Catch
                        End Try
                    End If
                End While
                Dim ienum1 As IDictionaryEnumerator = sl.GetEnumerator
                While ienum1.MoveNext
                    Dim de As DictionaryEntry = ienum1.Current
                    Dim dv As DeviceClass = CType(de.Value, DeviceClass)
                    Dim bGoOn As Boolean = True
                    If dv IsNot Nothing Then
                        If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                            ' Roots are skipped only when they expose no controls at all.
                            ' Standalone and child devices continue to the control filter.
                            If CAPIGetAllControls(dv.HSRef, False).Count = 0 Then bGoOn = False
                        End If
                        If bGoOn Then
                            Dim cc As New device_control
                            cc.ref = dv.HSRef
                            cc.name = dv.HSName
                            cc.location = dv.HSLocation
                            cc.location2 = dv.HSLocation2
                            cc.voice_command = dv.HSVoiceCommand
                            Dim controles As List(Of CAPI.CAPIControl) = CAPIGetAllControls(dv, True)
                            For Each pair As CAPI.CAPIControl In controles
                                ' bGoOn is reused per control. NotSpecified keeps every control;
                                ' any other use keeps only controls with an equal numeric use.
                                bGoOn = False
                                If controluse <> EControlUse.NotSpecified Then
                                    If CInt(controluse) = CInt(pair.ControlUse) Then bGoOn = True
                                ElseIf controluse = EControlUse.NotSpecified Then      'return all
                                    bGoOn = True
                                End If
                                If bGoOn Then
                                    cc.ControlPairs.Add(pair)
                                End If
                            Next
                            top.Devices.Add(cc)
                        End If
                    End If
                End While

                Dim as2 As New JavaScriptSerializer()
                as2.MaxJsonLength = 50000000
                s = as2.Serialize(top)
            End If
            Return s
        Catch ex As Exception
            WriteMon("Error", "Problem serializing data for JSON request (get control): " & ex.Message)
            Return "{ ""Response"":""Error, getting device control"" }"
        End Try
    End Function
    ''' <summary>
    ''' Reports the device count and the times of the most recent add and remove. A client comparing
    ''' these with values it saw earlier can tell whether devices were added or removed without
    ''' fetching the whole list.
    ''' </summary>
    Public Shared Function JSONGetDeviceInformation() As String
        Dim s As String = ""

        Try
            Dim di As New DeviceInformation
            di.Count = DeviceListSync.Count
            di.TimeLastDeviceAdded = gTimeLastDeviceAdded
            di.TimeLastDeviceRemoved = gTimeLastDeviceRemoved

            Dim as2 As New JavaScriptSerializer()
            as2.MaxJsonLength = 50000000
            s = as2.Serialize(di)
        Catch ex As Exception
            WriteMon("Error", "Problem getting device change information: " & ex.Message)
            Return "{ ""Response"":""Error, getting device change information"" }"
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Copies every category from gCategories into the reply and only then sets Response to ok. On
    ''' an exception the message is returned in a Response object instead.
    ''' </summary>
    Public Shared Function JSONGetCategories() As String
        Dim cl As New CategoryList
        Try
            For Each kv As KeyValuePair(Of String, clsCategoryManager.category) In gCategories.AllCategories
                Dim cat As clsCategoryManager.category = kv.Value
                cl.Categories.Add(cat)
            Next
            cl.Response = "ok"
            Dim as2 As New JavaScriptSerializer()
            Return as2.Serialize(cl)
        Catch ex As Exception
            Return "{ ""Response"":""Error, Exception: " & ex.Message & """ }"
        End Try
    End Function
#End Region
#Region "Helper Methods"
    ''' <summary>
    ''' Fills the v2 device record used by JSONGetDeviceAll: base fields, status text with HTML
    ''' preferred, control pairs, and the newer status controls and graphics. When the device API is
    ''' neither IP_XML nor Plug_In, the type is rewritten from the modern type info: roots report
    ''' IP_XML and other devices report Plug_In. Any exception makes it return Nothing.
    ''' </summary>
    Private Shared Function BuildDeviceV2(ByRef dv As DeviceClass) As device_datav2
        Dim d As New device_datav2
        Try
            d = New device_datav2
            d.ref = dv.HSRef
            d.name = dv.HSName.Trim
            d.location = dv.HSLocation.Trim
            d.location2 = dv.HSLocation2.Trim
            d.value = dv.HSdevValue
            d.device_type_string = dv.HSDevice_Type_String
            d.last_change = dv.HSLast_Change
            d.relationship = dv.HSRelationship
            d.associated_devices = dv.HSAssociatedDevices
            ' hide_from_view is taken from the device's DONT_LOG_HISTORY flag.
            d.hide_from_view = dv.dvMISC_Check(Enums.dvMISC.DONT_LOG_HISTORY)
            d.device_type = dv.HSDeviceType
            If d.device_type.Device_API <> DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.IP_XML And d.device_type.Device_API <> DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In Then
                ' Type and SubType for the rewritten record come from
                ' ZenmeTo.PluginLegacyTypeUtil.ToModernType applied to the device's legacy type.
                Dim t_info As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = ZenmeTo.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
                If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                    d.device_type.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.IP_XML
                Else
                    d.device_type.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                End If
                d.device_type.Device_Type = t_info.Type
                d.device_type.Device_SubType = t_info.SubType
            End If
            d.UserNote = dv.HSUserNote
            d.UserAccess = dv.HSUserAccess
            Dim si As CAPI.CAPIStatus
            si = CAPIGetStatus(dv.HSRef)
            ' Prefers the HTML status when it is non-empty and falls back to the plain status
            ' text.
            If si.StatusHTML <> "" Then
                d.status = si.StatusHTML
            Else
                d.status = si.Status
            End If
            d.status_image = si.ImageFile
            d.voice_command = dv.HSVoiceCommand.Trim

            d.misc = dv.Misc        'only included misc items that hs3+ expects, not all the stuff that is in the device_datav3
            ' Here STATUS_ONLY is ORed into the misc bits when DeviceHasStatus returns True.
            If DeviceHasStatus(dv) Then d.misc = d.misc Or Enums.dvMISC.STATUS_ONLY
            d.interface_name = dv.HSInterface

            Dim CAPIControls As List(Of CAPI.CAPIControl) = CAPIGetAllControls(dv, True)

            For Each c As CAPI.CAPIControl In CAPIControls
                d.ControlPairs.Add(c)
            Next

            'New v4 style Status Controls and Status Graphics
            Dim iStatusControls As HomeSeer.PluginSdk.Devices.Controls.StatusControlCollection = hsiface.GetStatusControlCollectionByRef(dv.HSRef)
            ' The null-conditional access leaves StatusControls Nothing when no collection comes
            ' back, instead of throwing.
            d.StatusControls = iStatusControls?.Values

            Dim iStatusGraphics As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) = hsiface.GetStatusGraphicsByRef(dv.HSRef)
            d.StatusGraphics = iStatusGraphics

            ' Each status graphic becomes a legacy status-only pair unless StatusPairs already
            ' holds one with the same value (single-value pairs) or the same range start (range
            ' pairs). Example: with an existing single pair for 0, a graphic for value 0 is
            ' skipped and one for 100 is added.
            If iStatusGraphics.Count > 0 Then
                For Each statusgraphic As HomeSeer.PluginSdk.Devices.StatusGraphic In iStatusGraphics
                    Dim add As Boolean = True
                    Dim vgpair1 As HomeSeerAPI.VSVGPairs.VSPair = ZenmeTo.Devices.Util.Controls.ToStatusOnlyVsPair(ZenmeTo.Devices.Util.Graphics.ToLegacyVgPair(statusgraphic))
                    vgpair1.ControlUse = statusgraphic.ControlUse
                    For Each p2 As VSVGPairs.VSPair In d.StatusPairs
                        If p2.PairType = VSVGPairs.VSVGPairType.SingleValue Then
                            If p2.Value = vgpair1.Value Then
                                add = False
                                vgpair1 = Nothing
                                Exit For
                            End If
                        Else
                            If p2.RangeStart = vgpair1.RangeStart Then
                                add = False
                                vgpair1 = Nothing
                                Exit For
                            End If
                        End If
                    Next
                    If add Then
                        ' Even without a duplicate, range graphics are not added, so only
                        ' single-value graphics reach StatusPairs.
                        If Not statusgraphic.IsRange Then
                            d.StatusPairs.Add(vgpair1)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return d
    End Function
    ''' <summary>
    ''' Builds the full v2 device tree. Requested refs, or "all", are first mapped from child to
    ''' parent. Matching roots and standalone devices become top-level entries with their children
    ''' nested under them, and the event list is appended unless excluded. Children never appear at
    ''' the top level. voice_only narrows the result to devices flagged for Google or Echo, further
    ''' narrowed by source for non-root devices.
    ''' </summary>
    Private Shared Function JSONGetDeviceAll(ByVal sref As String, ByVal voice_only As Boolean, ByVal user As String, ByVal pass As String, ByVal exclude_events As Boolean, ByVal source As String) As String
        Dim top As New TopLevelV2
        Dim s As String = ""
        Dim de_match As Boolean
        Dim d As device_datav2
        Dim de As DictionaryEntry
        top.TempFormatF = gGlobalTempScaleF
        top.LocationFirst = bLocationFirst
        top.gDeviceFeatureFormatForVoice = gDeviceFeatureFormatForVoice
        top.gDeviceFeatureLocationFormatForVoice = gDeviceFeatureLocationFormatForVoice


        Try


            If sref Is Nothing Then sref = "all"
            Dim srefs() As String = sref.Split(",")
            'check the sref to see if it is a child and if has a root, convert it to its root

            For i = 0 To UBound(srefs)
                Try
                    ' A child ref is replaced by the first entry of its association list, taken as
                    ' the parent, so asking for one child returns its whole family. Text that does
                    ' not parse, such as "all", throws, is caught, and stays as it is.
                    Dim dev As DeviceClass = GetDeviceByRef(Convert.ToInt32(srefs(i)))
                    If dev IsNot Nothing Then
                        If dev.HSRelationship = Enums.eRelationship.Child Then
                            Dim parentdev As DeviceClass = GetDeviceByRef(dev.HSAssociatedDevices(0))
                            If parentdev IsNot Nothing Then srefs(i) = parentdev.HSRef.ToString
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            Dim ietr As IDictionaryEnumerator = DeviceListSync.GetEnumerator
            While ietr.MoveNext()
                de = ietr.Current
                d = Nothing
                Dim dv As DeviceClass = CType(de.Value, DeviceClass)
                If dv IsNot Nothing Then
                    de_match = True
                    ' Only the first entry is tested for "all". A list such as "all,5" is
                    ' therefore treated as explicit refs.
                    If srefs(0) <> "all" Then
                        If srefs.Contains(dv.HSRef.ToString) Then
                            If CheckUserHasAccess(user, dv.HSUserAccess) Then
                                de_match = True
                            Else
                                de_match = False
                            End If
                        Else
                            de_match = False
                        End If
                    Else
                        de_match = CheckUserHasAccess(user, dv.HSUserAccess)
                    End If
                    If de_match Then
                        ' Top-level selection by relationship: roots pass, with the voice filter
                        ' checked on the root and its children; children never pass; standalone
                        ' devices pass subject to the voice and source filter. Any other
                        ' relationship value is handled the same way as standalone.
                        Select Case dv.HSRelationship
                            Case Enums.eRelationship.Parent_Root
                                ' For roots source is not applied. Any Google or Echo flag on the
                                ' root or on one of its children admits it.
                                If voice_only Then
                                    de_match = False
                                    If dv.dvMISC_Check(Enums.dvMISC.GOOGLE) Or dv.dvMISC_Check(Enums.dvMISC.ECHOSH) Then
                                        de_match = True
                                    Else             'check children for google or echo
                                        ' Non-positive refs in the association list are ignored.
                                        For Each si As Integer In dv.HSAssociatedDevices
                                            If si > 0 Then
                                                Dim sdv As DeviceClass = GetDeviceByRef(si)
                                                If sdv IsNot Nothing Then
                                                    If sdv.dvMISC_Check(Enums.dvMISC.GOOGLE) Or sdv.dvMISC_Check(Enums.dvMISC.ECHOSH) Then
                                                        de_match = True
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                Else
                                    de_match = True
                                End If
                            Case Enums.eRelationship.Child
                                de_match = False
                            Case Enums.eRelationship.Standalone
                                If voice_only Then
                                    If dv.dvMISC_Check(Enums.dvMISC.GOOGLE) Or dv.dvMISC_Check(Enums.dvMISC.ECHOSH) Then
                                        de_match = True
                                        ' With a source, only that service's flag counts. "google"
                                        ' needs GOOGLE, "echosh" needs ECHOSH, and any other text
                                        ' rejects the device.
                                        If source <> "" Then
                                            de_match = False
                                            If (source.ToLower = "google") And dv.dvMISC_Check(Enums.dvMISC.GOOGLE) Then
                                                de_match = True
                                            End If
                                            If (source.ToLower = "echosh") And dv.dvMISC_Check(Enums.dvMISC.ECHOSH) Then
                                                de_match = True
                                            End If
                                        End If
                                    Else
                                        de_match = False
                                    End If
                                End If
                            Case Else
                                Console.WriteLine("In JSONGetDevicesAll unknown relationship on device, assuming a child: " & dv.HSRef.ToString)
                                If voice_only Then
                                    'Because of new child associations from deleting  a child, these unknown relationship devices then show up as types 0 or 3
                                    'block sending these at all when getting voice devices
                                    If dv.dvMISC_Check(Enums.dvMISC.GOOGLE) Or dv.dvMISC_Check(Enums.dvMISC.ECHOSH) Then
                                        de_match = True
                                        If source <> "" Then
                                            de_match = False
                                            If (source.ToLower = "google") And dv.dvMISC_Check(Enums.dvMISC.GOOGLE) Then de_match = True
                                            If (source.ToLower = "echosh") And dv.dvMISC_Check(Enums.dvMISC.ECHOSH) Then de_match = True
                                        End If
                                    Else
                                        de_match = False
                                    End If
                                End If
                        End Select
                    End If
                    If de_match Then
                        d = BuildDeviceV2(dv)
                        If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                            If dv.HSAssociatedDevices IsNot Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                                Dim bIncludeChildren As Boolean = True
                                If dv.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Z_Wave Or dv.HSDeviceType.Device_Type = 8 Then bIncludeChildren = True       'include all children
                                ' Each associated device that still exists is built with
                                ' BuildDeviceV2 and nested under the root.
                                For Each sd As Integer In dv.HSAssociatedDevices
                                    Dim dv1 As DeviceClass = GetDeviceByRef(sd)
                                    If dv1 IsNot Nothing Then
                                        ' Children whose type string is "Scene Activation" are
                                        ' never nested under their root.
                                        If dv1.HSDevice_Type_String <> "Scene Activation" Then
                                            If bIncludeChildren Then
                                                Dim cd As device_datav2 = BuildDeviceV2(dv1)
                                                d.children.Add(cd)
                                            Else
                                                If voice_only Then
                                                    'almost everything has at least the device control use so this will only exclude impossible devices
                                                    If dv1.dvMISC_Check(Enums.dvMISC.GOOGLE) Or dv1.dvMISC_Check(Enums.dvMISC.ECHOSH) Then
                                                        Dim cd As device_datav2 = BuildDeviceV2(dv1)
                                                        d.children.Add(cd)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        top.Devices.Add(d)
                    End If
                End If
            End While

            ' Events use the same voice_only, source and user as the device selection, but their
            ' group filter is "all".
            If Not exclude_events Then
                top.Events = GetEvents("all", voice_only, source, user)         'to simplify for sending events on every device change just all events regardless of which devices are selected
            End If

            Dim as2 As New JavaScriptSerializer()
            as2.MaxJsonLength = 50000000
            s = as2.Serialize(top)
            Return s
        Catch ex As Exception
            WriteMon("Error", "Problem serializing data for JSON request (get device all): " & ex.Message)
            Return "{ ""Response"":""Error, getting device status"" }"
        End Try
    End Function
    ''' <summary>
    ''' Returns flat device records filtered by refs, user access, voice flags, locations and,
    ''' optionally, top-level devices only. everything=True hands the whole request to
    ''' JSONGetDeviceAll. Results are sorted by location and name. compress omits empty or default
    ''' fields and replaces device_type with a three-number array to shrink the JSON.
    ''' </summary>
    Public Shared Function JSONGetDeviceStatus(ByVal sRef As String, ByVal location1 As String, ByVal location2 As String, ByVal voice_only As Boolean, ByVal user As String, ByVal pass As String, ByVal everything As Boolean, ByVal compress As Boolean, ByVal deviceonly As Boolean, ByVal exclude_events As Boolean, ByVal source As String) As String

        If everything = True Then
            Return JSONGetDeviceAll(sRef, voice_only, user, pass, exclude_events, source)
        End If
        Dim top As New TopLevel
        Dim s As String = ""
        Dim de_match As Boolean
        Dim d As device_data
        Dim srefs() As String
        Dim de As DictionaryEntry
        Dim sl As New SortedList
        top.TempFormatF = gGlobalTempScaleF
        If sRef Is Nothing Then sRef = "all"
        srefs = sRef.Split(",")
        ' A null or empty location filter means "all". Filters and device locations are then
        ' compared in lower case.
        If location1 Is Nothing Then location1 = "all"
        If location2 Is Nothing Then location2 = "all"
        If location1 = "" Then location1 = "all"
        If location2 = "" Then location2 = "all"
        location1 = location1.ToLower
        location2 = location2.ToLower
        Try
            Dim s1 As String = ""
            Dim ienum As IDictionaryEnumerator = DeviceListSync.GetEnumerator
            While ienum.MoveNext
                de = ienum.Current
                Dim dv As DeviceClass = CType(de.Value, DeviceClass)
                If dv IsNot Nothing Then
                    ' With explicit refs, unlisted devices are skipped before the access check.
                    ' Again only the first entry is tested for "all".
                    If srefs(0) <> "all" Then
                        If Not srefs.Contains(dv.HSRef.ToString) Then Continue While
                    End If
                    If CheckUserHasAccess(user, dv.HSUserAccess) Then
                        de_match = True
                        If dv IsNot Nothing Then
                            'see if looking for only voice enabled devices
                            If voice_only Then
                                ' voice_only requires the Google or Echo flag. A source of
                                ' "google" or "echosh" then demands that specific flag, and any
                                ' other non-empty source rejects the device.
                                If dv.dvMISC_Check(Enums.dvMISC.GOOGLE) Or dv.dvMISC_Check(Enums.dvMISC.ECHOSH) Then
                                    de_match = True
                                    If source <> "" Then
                                        de_match = False
                                        If (source.ToLower = "google") And dv.dvMISC_Check(Enums.dvMISC.GOOGLE) Then de_match = True
                                        If (source.ToLower = "echosh") And dv.dvMISC_Check(Enums.dvMISC.ECHOSH) Then de_match = True
                                    Else
                                        de_match = True
                                    End If
                                Else
                                    de_match = False
                                End If
                            Else
                                de_match = True
                            End If
                            If de_match Then
                                ' Same sort key as the other listings: the two locations in the
                                ' configured order, then name and ref. A colliding key is dropped
                                ' by the empty Catch.
                                If bLocationFirst Then
                                    s1 = dv.HSLocation & " " & dv.HSLocation2 & " " & dv.HSName & dv.HSRef.ToString
                                Else
                                    s1 = dv.HSLocation2 & " " & dv.HSLocation & " " & dv.HSName & dv.HSRef.ToString
                                End If
                                Try
                                    sl.Add(s1, dv)
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End If
            End While
            Dim ienum1 As IDictionaryEnumerator = sl.GetEnumerator
            While ienum1.MoveNext
                de = ienum1.Current
                Dim dv As DeviceClass = CType(de.Value, DeviceClass)
                de_match = True
                If dv IsNot Nothing Then
                    ' "all" on one side matches anything; otherwise equality is case-insensitive.
                    ' Example: location1 "kitchen" with location2 "all" keeps every device whose
                    ' first location is Kitchen, whatever its second.
                    If (location1 = "all" And location2 = "all") _
                            Or (location1 = dv.HSLocation.ToLower And location2 = "all") _
                            Or (location2 = dv.HSLocation2.ToLower And location1 = "all") _
                            Or (location1 = dv.HSLocation.ToLower And location2 = dv.HSLocation2.ToLower) Then
                        de_match = True
                    Else
                        de_match = False
                    End If
                    ' deviceonly keeps roots and standalone devices and drops children and any
                    ' other relationship value.
                    If deviceonly Then
                        If dv.HSRelationship <> Enums.eRelationship.Parent_Root AndAlso dv.HSRelationship <> Enums.eRelationship.Standalone Then
                            de_match = False
                        End If
                    End If
                    If de_match = True Then

                        d = New device_data
                        d.ref = dv.HSRef
                        d.name = dv.HSName
                        d.location = dv.HSLocation
                        d.location2 = dv.HSLocation2
                        d.value = dv.HSdevValue
                        d.device_type_string = dv.HSDevice_Type_String
                        ' Fields set to Nothing under compress are then omitted by
                        ' NullValueHandling.Ignore during serialization.
                        If compress Then d.device_type_string = Nothing
                        d.last_change = dv.HSLast_Change
                        d.relationship = dv.HSRelationship
                        d.associated_devices = dv.HSAssociatedDevices
                        d.hide_from_view = dv.dvMISC_Check(Enums.dvMISC.DONT_LOG_HISTORY)
                        d.device_type = dv.HSDeviceType
                        If compress Then
                            ' The compressed type is a three-element array in the order
                            ' Device_API, Device_Type, Device_SubType, and the full device_type
                            ' object is removed.
                            d.device_type_values = New Integer(2) {}
                            d.device_type_values(0) = dv.HSDeviceType.Device_API
                            d.device_type_values(1) = dv.HSDeviceType.Device_Type
                            d.device_type_values(2) = dv.HSDeviceType.Device_SubType
                            d.device_type = Nothing
                        End If

                        d.UserNote = dv.HSUserNote
                        If compress And d.UserNote = "" Then d.UserNote = Nothing
                        d.UserAccess = dv.HSUserAccess
                        Dim si As CAPI.CAPIStatus
                        si = CAPIGetStatus(dv.HSRef)
                        d.status = si.Status
                        If d.status Is Nothing Then d.status = ""
                        If compress And d.status = "" Then d.status = Nothing
                        d.status_image = si.ImageFile
                        If compress And d.status_image = "" Then d.status_image = Nothing
                        d.voice_command = dv.HSVoiceCommand
                        If compress And d.voice_command = "" Then d.voice_command = Nothing

                        'need to check later versions
                        d.misc = dv.Misc        'only included misc items that hs3+ expects, not all the stuff that is in the device_datav3
                        ' Here STATUS_ONLY is ORed into the misc bits when DeviceHasStatus returns
                        ' False.
                        If DeviceHasStatus(dv) = False Then d.misc = d.misc Or Enums.dvMISC.STATUS_ONLY
                        d.interface_name = dv.HSInterface
                        top.Devices.Add(d)
                    End If
                End If
            End While

            Dim settings As New JsonSerializerSettings
            settings.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat

            ' DefaultValueHandling.Ignore also omits fields equal to their type's default, such as
            ' a value of 0 or a False flag, so a compressed reply may lack them entirely.
            If compress Then
                settings.NullValueHandling = NullValueHandling.Ignore
                settings.DefaultValueHandling = DefaultValueHandling.Ignore
            End If

            s = JsonConvert.SerializeObject(top, settings)
            Return s
        Catch ex As Exception
            WriteMon("Error", "Problem serializing data for JSON request (device status): " & ex.Message)
            Return "{ ""Response"":""Error, getting device status"" }"
        End Try
    End Function
    ''' <summary>
    ''' True only when the status-pair array exists and has at least one entry. Both null and empty
    ''' give False.
    ''' </summary>
    Private Shared Function DeviceHasStatus(ByRef dv As DeviceClass) As Boolean
        Dim vs As VSVGPairs.VSPair() = dv.VSPairs.GetStatusPairs
        If vs Is Nothing Then
            Return False
        Else
            If vs.Length = 0 Then Return False
        End If
        Return True
    End Function
#End Region
#Region "Echo dedicated Methods"
    ''' <summary>
    ''' Returns a fixed Alexa health-check reply that reports healthy. No device or system state is
    ''' consulted.
    ''' </summary>
    Public Shared Function JSONEchoHealthCheck() As String
        Try
            Return "{ ""header"": { ""namespace"": ""Alexa.ConnectedHome.System"", ""name"": ""HealthCheckResponse"", ""payloadVersion"": ""2""  },  ""payload"": { ""description"": ""The system Is currently healthy"", ""isHealthy"": true } }"
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Writes the range of the first Dim control pair into the ByRef arguments. With no such pair
    ''' it falls back to 0 to 99.
    ''' </summary>
    Private Shared Sub GetRangeForDim(ByRef dv As DeviceClass, ByRef range_start As Integer, ByRef range_end As Integer)
        For Each pair As VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
            If pair.ControlUse = ePairControlUse._Dim Then
                range_start = CInt(pair.RangeStart)
                range_end = CInt(pair.RangeEnd)
                Exit Sub
            End If
        Next
        range_start = 0
        range_end = 99
    End Sub
    ''' <summary>
    ''' Value of the first On control pair, or 255 when the device has none.
    ''' </summary>
    Private Shared Function GetValueForOn(ByRef dv As DeviceClass) As Integer
        For Each pair As VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
            If pair.ControlUse = ePairControlUse._On Then
                Return CInt(pair.Value)
            End If
        Next
        Return 255
    End Function
    ''' <summary>
    ''' Value of the first Off control pair, or 0 when the device has none.
    ''' </summary>
    Private Shared Function GetValueForOff(ByRef dv As DeviceClass) As Integer
        For Each pair As VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
            If pair.ControlUse = ePairControlUse._Off Then
                Return CInt(pair.Value)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Runs one smart-home command (ON, OFF, DIM, SETTEMP, RAISETEMP, LOWERTEMP) on the given ref
    ''' and answers in the Alexa ConnectedHome version 2 message format. ON, OFF and DIM use the
    ''' device's own controls. Temperature commands need a root device, whose current thermostat
    ''' mode decides whether the cool setpoint, the heat setpoint or both are changed; each new
    ''' setpoint is range-checked before sending. Every reply carries a fresh GUID as its messageId.
    ''' </summary>
    Public Shared Function JSONEchoControl(ByVal command As String, ByVal value_st As String, ByVal adjust_type As String, ByVal adjust_unit As String, ByVal ref As String) As String
        Try
            ' value_st is a percentage for DIM and a temperature or temperature step for the
            ' setpoint commands. ParseDouble reads it with the invariant culture first.
            Dim new_value As Double = ParseDouble(value_st)
            Dim s As String = ""
            Dim ret_type As String = ""
            Dim new_setpoint As Double
            Dim dv As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
            Dim heat_set_dv As DeviceClass = Nothing        'heat
            Dim cool_set_dv As DeviceClass = Nothing        'cool
            Dim cuse_used As EControlUse
            Dim current_mode_use As EControlUse
            Dim l_setpoint As Double
            Dim u_setpoint As Double
            Dim guid As String = System.Guid.NewGuid.ToString
            Dim echo_ret_message As String
            If dv IsNot Nothing Then
                Dim control As CAPI.CAPIControl = Nothing
                Dim control1 As CAPI.CAPIControl = Nothing
                Dim control2 As CAPI.CAPIControl = Nothing
                Dim current_mode As String
                Dim current_mode_value As Double
                Select Case command
                    Case "ON"
                        cuse_used = EControlUse.[On]
                        ret_type = "TurnOnConfirmation"
                        control = GetDeviceCAPIControlMatchByUse(dv, cuse_used, command)
                        ' Without an On control a fan-on control is used instead. OFF likewise
                        ' falls back to fan-auto.
                        If control Is Nothing Then control = GetDeviceCAPIControlMatchByUse(dv, EControlUse.ThermFanOn, command)
                    Case "OFF"
                        cuse_used = EControlUse.[Off]
                        ret_type = "TurnOffConfirmation"
                        control = GetDeviceCAPIControlMatchByUse(dv, cuse_used, command)
                        If control Is Nothing Then control = GetDeviceCAPIControlMatchByUse(dv, EControlUse.ThermFanAuto, command)
                    Case "DIM"
                        cuse_used = EControlUse.[Dim]
                        control = GetDeviceCAPIControlMatchByUse(dv, cuse_used, command)
                    Case "SETTEMP", "RAISETEMP", "LOWERTEMP"
                        ' Temperature commands need the thermostat root, whose Mode child decides
                        ' the target. In heat or cool mode, dv is replaced by the matching
                        ' setpoint child.
                        If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                            current_mode_use = GetCurrentModeUse(dv)
                            ' A mode use that matches none of these cases leaves every control
                            ' Nothing, which ends in the TargetOfflineError reply further down.
                            Select Case current_mode_use
                                Case EControlUse.ThermModeCool
                                    dv = GetCoolSetDevice(dv)
                                    control = GetDeviceCAPIControlMatchByUse(dv, EControlUse.CoolSetPoint, command)
                                    cuse_used = EControlUse.CoolSetPoint
                                Case EControlUse.ThermModeHeat
                                    dv = GetHeatSetDevice(dv)
                                    control = GetDeviceCAPIControlMatchByUse(dv, EControlUse.HeatSetPoint, command)
                                    cuse_used = EControlUse.HeatSetPoint
                                ' Auto mode changes both setpoints. cuse_used is set to
                                ' HeatSetPoint only so that the setpoint branch below is taken.
                                Case EControlUse.ThermModeAuto
                                    heat_set_dv = GetHeatSetDevice(dv)
                                    cool_set_dv = GetCoolSetDevice(dv)
                                    control1 = GetDeviceCAPIControlMatchByUse(heat_set_dv, EControlUse.HeatSetPoint, command)
                                    control2 = GetDeviceCAPIControlMatchByUse(cool_set_dv, EControlUse.CoolSetPoint, command)
                                    cuse_used = EControlUse.HeatSetPoint
                                Case EControlUse.ThermModeOff
                                    ' Mode off is refused with a ThermostatIsOff error before
                                    ' anything is sent.
                                    s = "{ ""header"": {""messageId"": """ & guid & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""UnwillingToSetValueError"", ""payloadVersion"": ""2""  },  ""payload"": { ""errorInfo"":{ ""code"": ""ThermostatIsOff"",  ""description"": ""The requested operation cannot be executed because the thermostat mode is off""    } } }"
                                    Return s
                            End Select
                        Else
                            s = "{ ""header"": { ""messageId"": """ & guid & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""DriverInternalError"", ""payloadVersion"": ""2""  },  ""payload"": { ""code"": ""INTERNAL_ERROR"",  ""description"": ""Device not found""     } }"
                            Return s
                        End If
                    Case Else
                        'raisetemp, lowertemp, setvalue
                        'must find the mode first
                        s = "{ ""header"": { ""messageId"": """ & guid & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""DriverInternalError"", ""payloadVersion"": ""2""  },  ""payload"": { ""code"": ""INTERNAL_ERROR"",  ""description"": ""Device not found""     } }"
                        Return s
                End Select
                current_mode = ""
                current_mode_value = 0
                ' And binds tighter than Or, so this reads as control set, or both control2 and
                ' control1 set. The second case is auto mode.
                If control IsNot Nothing Or control2 IsNot Nothing And control1 IsNot Nothing Then
                    'for so just hs3 devices, no PIs for valbedex yet
                    If cuse_used = EControlUse.[Dim] Then
                        Select Case adjust_type
                            ' ABSOLUTE sends the requested percentage as the control value without
                            ' scaling it to the device range.
                            Case "ABSOLUTE"
                                control.ControlValue = new_value
                                ret_type = "SetPercentageConfirmation"
                            Case "RELATIVEUP"
                                ' Steps the current value by a percentage of the dim range,
                                ' widened to include On/Off values just outside it. Example: range
                                ' 1 to 98 with Off 0 and On 99 becomes 0 to 99; at 40 with +25 the
                                ' value is 40 + 0.25 × 99 = 64.75, sent as 65. Results at or above
                                ' the top become the On value. A non-positive amount leaves the
                                ' control value unchanged.
                                If new_value > 0 Then
                                    Dim value_for_on As Integer = GetValueForOn(dv)
                                    Dim value_for_off As Integer = GetValueForOff(dv)
                                    Dim range_start As Integer
                                    Dim range_end As Integer
                                    GetRangeForDim(dv, range_start, range_end)
                                    If value_for_off = range_start - 1 Then range_start = value_for_off
                                    If value_for_on = range_end + 1 Then range_end = value_for_on
                                    Dim new_value1 As Double = dv.HSdevValue
                                    new_value1 = new_value1 + (new_value / 100) * (range_end - range_start)
                                    If new_value1 >= range_end Then new_value1 = value_for_on
                                    If new_value1 <= range_start Then new_value1 = value_for_off
                                    control.ControlValue = Convert.ToInt32(new_value1)
                                End If
                                ret_type = "IncrementPercentageConfirmation"
                            Case "RELATIVEDOWN"
                                ' The mirror of RELATIVEUP. Example: 40 − 0.25 × 99 = 15.25, sent
                                ' as 15. A result at or below the range start becomes the Off
                                ' value.
                                If new_value > 0 Then
                                    Dim value_for_on As Integer = GetValueForOn(dv)
                                    Dim value_for_off As Integer = GetValueForOff(dv)
                                    Dim range_start As Integer
                                    Dim range_end As Integer
                                    GetRangeForDim(dv, range_start, range_end)
                                    If value_for_off = range_start - 1 Then range_start = value_for_off
                                    If value_for_on = range_end + 1 Then range_end = value_for_on
                                    Dim new_value1 As Double = dv.HSdevValue
                                    new_value1 = new_value1 - (new_value / 100) * (range_end - range_start)
                                    If new_value1 >= range_end Then new_value1 = value_for_on
                                    If new_value1 <= range_start Then new_value1 = value_for_off
                                    control.ControlValue = Convert.ToInt32(new_value1)
                                End If
                                ret_type = "DecrementPercentageConfirmation"
                        End Select
                    ElseIf cuse_used = EControlUse.HeatSetPoint Or cuse_used = EControlUse.CoolSetPoint Then
                        ' new_setpoint is what is sent to the device. current_mode_value is what
                        ' the reply echoes back as the target temperature.
                        new_setpoint = new_value
                        Select Case command
                            Case "SETTEMP"
                                ' With the Fahrenheit scale the requested value is converted and
                                ' rounded before sending, while the reply still echoes the value
                                ' as received.
                                If gGlobalTempScaleF Then new_setpoint = Math.Round(Convert_C_to_F(new_value, ""))
                                ret_type = "SetTargetTemperatureConfirmation"
                                current_mode_value = new_value
                                Select Case current_mode_use
                                    Case EControlUse.ThermModeHeat, EControlUse.ThermModeCool
                                        s = GetRangeError(dv.VSPairs.GetControlPairs, cuse_used, new_setpoint, guid)
                                        If s <> "" Then Return s
                                    Case EControlUse.ThermModeAuto
                                        ' Auto mode spreads the target to 2 below for heat and 2
                                        ' above for cool. Example: 72 gives 70 and 74, each
                                        ' checked against its own setpoint pair's range.
                                        l_setpoint = new_setpoint - 2
                                        u_setpoint = new_setpoint + 2
                                        s = GetRangeError(heat_set_dv.VSPairs.GetControlPairs, EControlUse.HeatSetPoint, l_setpoint, guid)
                                        If s <> "" Then Return s
                                        s = GetRangeError(cool_set_dv.VSPairs.GetControlPairs, EControlUse.CoolSetPoint, u_setpoint, guid)
                                        If s <> "" Then Return s
                                End Select
                            Case "RAISETEMP"
                                ret_type = "IncrementTargetTemperatureConfirmation"
                                If gGlobalTempScaleF Then
                                    ' In Fahrenheit the step is multiplied by 1.8. Example: +2 on
                                    ' a setpoint of 70 gives 73.6, rounded to 74. The reply value
                                    ' is converted back with Convert_F_to_C.
                                    new_setpoint = Math.Round(dv.HSdevValue + (new_value * 1.8))
                                    current_mode_value = Convert_F_to_C(new_setpoint, "")
                                Else
                                    current_mode_value = dv.HSdevValue + new_value
                                    new_setpoint = current_mode_value
                                End If
                                Select Case current_mode_use
                                    Case EControlUse.ThermModeHeat, EControlUse.ThermModeCool
                                        s = GetRangeError(dv.VSPairs.GetControlPairs, cuse_used, new_setpoint, guid)
                                        If s <> "" Then Return s
                                    Case EControlUse.ThermModeAuto
                                        'get the current average, then find it for both heat and cool
                                        new_setpoint = cool_set_dv.HSdevValue - ((cool_set_dv.HSdevValue - heat_set_dv.HSdevValue) / 2)
                                        If gGlobalTempScaleF Then
                                            new_setpoint = Math.Round(new_setpoint + (new_value * 1.8))
                                            current_mode_value = Convert_F_to_C(new_setpoint, "")
                                        Else
                                            current_mode_value = new_setpoint + new_value
                                            new_setpoint = current_mode_value
                                        End If
                                        l_setpoint = new_setpoint - 2
                                        u_setpoint = new_setpoint + 2
                                        s = GetRangeError(heat_set_dv.VSPairs.GetControlPairs, EControlUse.HeatSetPoint, l_setpoint, guid)
                                        If s <> "" Then Return s
                                        s = GetRangeError(cool_set_dv.VSPairs.GetControlPairs, EControlUse.CoolSetPoint, u_setpoint, guid)
                                        If s <> "" Then Return s
                                End Select

                            Case "LOWERTEMP"
                                ret_type = "DecrementTargetTemperatureConfirmation"
                                If gGlobalTempScaleF Then
                                    new_setpoint = Math.Round(dv.HSdevValue - (new_value * 1.8))
                                    current_mode_value = Convert_F_to_C(new_setpoint, "")
                                Else
                                    current_mode_value = dv.HSdevValue - new_value
                                    new_setpoint = current_mode_value
                                End If
                                Select Case current_mode_use
                                    Case EControlUse.ThermModeHeat, EControlUse.ThermModeCool
                                        s = GetRangeError(dv.VSPairs.GetControlPairs, cuse_used, new_setpoint, guid)
                                        If s <> "" Then Return s
                                    Case EControlUse.ThermModeAuto
                                        ' Same midpoint calculation as RAISETEMP, then moved down
                                        ' by the step, with the same Fahrenheit handling.
                                        new_setpoint = cool_set_dv.HSdevValue - ((cool_set_dv.HSdevValue - heat_set_dv.HSdevValue) / 2)
                                        If gGlobalTempScaleF Then
                                            new_setpoint = Math.Round(new_setpoint - (new_value * 1.8))
                                            current_mode_value = Convert_F_to_C(new_setpoint, "")
                                        Else
                                            current_mode_value = new_setpoint - new_value
                                            new_setpoint = current_mode_value
                                        End If
                                        l_setpoint = new_setpoint - 2
                                        u_setpoint = new_setpoint + 2
                                        s = GetRangeError(heat_set_dv.VSPairs.GetControlPairs, EControlUse.HeatSetPoint, l_setpoint, guid)
                                        If s <> "" Then Return s
                                        s = GetRangeError(cool_set_dv.VSPairs.GetControlPairs, EControlUse.CoolSetPoint, u_setpoint, guid)
                                        If s <> "" Then Return s
                                End Select
                        End Select

                        ' Heat or cool mode sends a single setpoint. Auto mode loads both
                        ' controls: the upper value on the cool control and the lower on the heat
                        ' control.
                        Select Case current_mode_use
                            Case EControlUse.ThermModeHeat, EControlUse.ThermModeCool
                                control.ControlValue = new_setpoint
                            Case EControlUse.ThermModeAuto
                                control2.ControlValue = u_setpoint
                                control1.ControlValue = l_setpoint
                        End Select

                        'Set the new temp of the current mode in a response
                        Dim parent_dv As DeviceClass = Nothing
                        ' The mode text for the reply comes from the root's Mode child. When dv is
                        ' a setpoint child its parent is looked up, and a failure there leaves the
                        ' mode text empty.
                        If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                            parent_dv = dv
                        Else
                            Try
                                parent_dv = dv.HSGetParent
                            Catch

                            End Try
                        End If
                        If parent_dv IsNot Nothing Then
                            current_mode = GetCurrentMode(parent_dv)
                        End If
                    Else
                        If command = "ON" Then
                            ret_type = "TurnOnConfirmation"
                        ElseIf command = "OFF" Then
                            ret_type = "TurnOffConfirmation"
                        End If
                    End If
                    If (gDebug And DEBUG_JSON) = DEBUG_JSON Then WriteMon("Info", "Controling device " & dv.HSName & " from JSON ECHO")
                    Dim response As CAPI.CAPIControlResponse
                    ' In auto mode the cool setpoint is sent first and the heat setpoint only if
                    ' that succeeded. control then refers to the heat control, so the reachability
                    ' check below uses its device.
                    Select Case cuse_used
                        Case EControlUse.[On], EControlUse.[Off], EControlUse.[Dim]
                            response = CAPIControlHandler(control)
                        Case EControlUse.HeatSetPoint, EControlUse.CoolSetPoint
                            Select Case current_mode_use
                                Case EControlUse.ThermModeHeat, EControlUse.ThermModeCool
                                    response = CAPIControlHandler(control)
                                Case EControlUse.ThermModeAuto
                                    response = CAPIControlHandler(control2)
                                    If response = 1 Then response = CAPIControlHandler(control1)
                                    control = control1
                            End Select
                    End Select
                    ' Re-reads the device behind the last sent control. Response 1 together with a
                    ' valid value gives a confirmation; anything else gives TargetOfflineError.
                    dv = Scheduler.Global_Utils.GetDeviceByRef(control.Ref)
                    If response = 1 And dv.InvalidValue = False Then
                        If ret_type = "SetTargetTemperatureConfirmation" Or ret_type = "IncrementTargetTemperatureConfirmation" Or ret_type = "DecrementTargetTemperatureConfirmation" Then
                            ' Temperature confirmations carry targetTemperature and the mode text.
                            ' All other confirmations have an empty payload.
                            echo_ret_message = "{ ""header"": { ""messageId"": """ & guid & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": """ & ret_type & """, ""payloadVersion"": ""2""  },  ""payload"": {    ""targetTemperature"":{""value"":" & current_mode_value & "},""temperatureMode"":{""value"": """ & current_mode & """ }  } }"
                        Else
                            echo_ret_message = "{ ""header"": { ""messageId"": """ & guid & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": """ & ret_type & """, ""payloadVersion"": ""2""  },  ""payload"": {   } }"
                        End If
                    Else
                        echo_ret_message = "{ ""header"": { ""messageId"": """ & guid & """, ""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""TargetOfflineError"", ""payloadVersion"": ""2""  },  ""payload"": {      } }"
                    End If
                Else
                    echo_ret_message = "{ ""header"": { ""messageId"": """ & guid & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""TargetOfflineError"", ""payloadVersion"": ""2""  },  ""payload"": {      } }"
                End If
            Else
                'device not found
                echo_ret_message = "{ ""header"": { ""messageId"": """ & guid & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""TargetOfflineError"", ""payloadVersion"": ""2""  },  ""payload"": { ""code"": ""INTERNAL_ERROR"",  ""description"": ""Device not found""     } }"
            End If
            Return echo_ret_message
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Checks new_setpoint against the range of the first pair whose control use equals cuse.
    ''' Returns an Alexa ValueOutOfRangeError naming that range, or an empty string when the value
    ''' is in range or no pair matches. With the Fahrenheit scale the reported bounds are converted
    ''' with Convert_C_to_F and rounded by CInt.
    ''' </summary>
    Private Shared Function GetRangeError(ByVal pairs() As VSVGPairs.VSPair, ByVal cuse As EControlUse, ByVal new_setpoint As Double, ByVal gdst As String) As String
        Dim s As String = ""
        For Each pair As VSVGPairs.VSPair In pairs
            If CInt(pair.ControlUse) = CInt(cuse) Then
                If (new_setpoint < pair.RangeStart) Or (new_setpoint > pair.RangeEnd) Then
                    Dim l_val As Double = pair.RangeStart
                    Dim u_val As Double = pair.RangeEnd
                    If gGlobalTempScaleF Then
                        l_val = CInt(Convert_C_to_F(pair.RangeStart, ""))
                        u_val = CInt(Convert_C_to_F(pair.RangeEnd, ""))
                    End If

                    s = "{ ""header"": { ""messageId"": """ & gdst & """,""namespace"": ""Alexa.ConnectedHome.Control"", ""name"": ""ValueOutOfRangeError"", ""payloadVersion"": ""2""  },  ""payload"": { ""minimumValue"":" & l_val.ToString & ",""maximumValue"":" & u_val.ToString & "  } }"
                    Return s
                End If
            End If
        Next
        Return s
    End Function
    ''' <summary>
    ''' Finds the root's first associated device of type Mode and returns the control use of the
    ''' pair for its current value. Without such a device the result is 0.
    ''' </summary>
    Private Shared Function GetCurrentModeUse(ByRef dvRoot As DeviceClass) As EControlUse
        If dvRoot Is Nothing Then Return ""
        For Each si As Integer In dvRoot.HSAssociatedDevices
            Dim dv As DeviceClass = GetDeviceByRef(si)
            If dv IsNot Nothing Then
                Select Case dv.HSDeviceType.Device_Type
                    Case Enums.eDeviceType.Mode
                        Dim vsp As Scheduler.Classes.clsVSPairs = dv.VSPairs
                        If vsp IsNot Nothing Then
                            Return vsp.GetControlUse(dv.HSdevValue)
                        End If
                End Select
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Same search as GetCurrentModeUse, but returns the status text of the mode's current value,
    ''' which the reply sends as temperatureMode. Returns empty when no Mode device is found.
    ''' </summary>
    Private Shared Function GetCurrentMode(ByRef dvRoot As DeviceClass) As String
        If dvRoot Is Nothing Then Return ""
        For Each si As Integer In dvRoot.HSAssociatedDevices
            Dim dv As DeviceClass = GetDeviceByRef(si)
            If dv IsNot Nothing Then
                Select Case dv.HSDeviceType.Device_Type
                    Case Enums.eDeviceType.Mode
                        Dim vsp As Scheduler.Classes.clsVSPairs = dv.VSPairs
                        If vsp IsNot Nothing Then
                            Return vsp.GetString(dv.HSdevValue, "", Nothing)
                        End If
                End Select
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Returns the first associated Thermostat device with subtype Heat_Set_Point, skipping refs
    ''' that no longer resolve. Returns Nothing when none is found.
    ''' </summary>
    Private Shared Function GetHeatSetDevice(ByRef dvRoot As DeviceClass) As DeviceClass
        For Each si As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim dv As DeviceClass = GetDeviceByRef(si)
            If dv Is Nothing Then Continue For
            Select Case dv.DeviceType_Get(Nothing).Device_Type
                Case Enums.eDeviceType.Thermostat
                    Select Case dv.DeviceType_Get(Nothing).Device_SubType
                        Case Enums.eDeviceSubtype.Thermostat.Heat_Set_Point
                            Return dv
                    End Select
            End Select
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first associated Thermostat device with subtype Cool_Set_Point, skipping refs
    ''' that no longer resolve. Returns Nothing when none is found.
    ''' </summary>
    Private Shared Function GetCoolSetDevice(ByRef dvRoot As DeviceClass) As DeviceClass
        For Each si As Integer In dvRoot.AssociatedDevices(Nothing)
            Dim dv As DeviceClass = GetDeviceByRef(si)
            If dv Is Nothing Then Continue For
            Select Case dv.DeviceType_Get(Nothing).Device_Type
                Case Enums.eDeviceType.Thermostat
                    Select Case dv.DeviceType_Get(Nothing).Device_SubType
                        Case Enums.eDeviceSubtype.Thermostat.Cool_Set_Point
                            Return dv
                    End Select
            End Select
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the Alexa discovery reply from every device the user can access that is flagged
    ''' ECHODISCOVERABLE, sorted by location and name. Z-Wave roots are offered as thermostats with
    ''' only temperature actions, and Z-Wave non-root devices are excluded. Other devices are kept
    ''' only when at least one control maps to an Alexa action. Friendly names are made unique by
    ''' adding locations when needed, and a voice command overrides the name.
    ''' </summary>
    Public Shared Function JSONEchoDiscovery(ByVal version As String, ByVal user As String, ByVal pass As String) As String
        Dim top As New TopLevel
        Dim s As String = ""

        WriteMon("Info", "Amazon Echo Discovery requested, version: " & version)

        Dim dvc As DeviceClass
        Dim dv As DiscoveredAppliance
        Dim de As DictionaryEntry
        Dim bAdd As Boolean
        Dim controles As List(Of CAPI.CAPIControl)
        Dim echo As New DiscoveredDevices
        Dim bAddparent As Boolean = False
        Try
            Dim roots As New SortedList
            Dim s1 As String = ""
            Dim ienum As IDictionaryEnumerator = DeviceListSync.GetEnumerator
            While ienum.MoveNext
                de = ienum.Current
                dvc = CType(de.Value, DeviceClass)
                If CheckUserHasAccess(user, dvc.HSUserAccess) Then
                    If dvc IsNot Nothing Then
                        If bLocationFirst Then
                            s1 = dvc.HSLocation & " " & dvc.HSLocation2 & " " & dvc.HSName & dvc.HSRef.ToString
                        Else
                            s1 = dvc.HSLocation2 & " " & dvc.HSLocation & " " & dvc.HSName & dvc.HSRef.ToString
                        End If
                        Try
                            If dvc.dvMISC_Check(Enums.dvMISC.ECHODISCOVERABLE) Then
                                ' Only devices flagged ECHODISCOVERABLE enter roots. Every later
                                ' name-uniqueness check compares against this set alone.
                                roots.Add(s1, dvc)
                            End If
                        Catch
                        End Try
                    End If
                End If
            End While
            Dim ienum1 As IDictionaryEnumerator = roots.GetEnumerator
            While ienum1.MoveNext
                de = ienum1.Current
                Try
                    bAddparent = False
                    dvc = CType(de.Value, DeviceClass)
                    bAdd = True
                    If dvc IsNot Nothing Then
                        'exclude the root devices that don't have any controls, this should result in only virtual devices being excluded
                        If dvc.HSRelationship = Enums.eRelationship.Parent_Root Then
                            ' Z-Wave roots are advertised with the three temperature actions
                            ' whatever controls they actually have.
                            If dvc.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Z_Wave Then
                                bAddparent = True
                                'control vars for echo z-wave thermostats
                            Else
                                ' Other roots are dropped when they expose no controls at all.
                                If CAPIGetAllControls(dvc.HSRef, False).Count = 0 Then bAdd = False
                            End If
                        Else
                            ' Non-root Z-Wave devices are left out, so Z-Wave hardware appears
                            ' only through its root.
                            If dvc.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Z_Wave Then
                                bAdd = False
                            End If
                        End If
                        If bAdd Then
                            Dim actualname As String = ""
                            Dim locname As String = ""
                            ' Name choice: the voice command if set; otherwise the plain name if
                            ' no other discoverable device shares it; otherwise a location plus
                            ' the name; if that still clashes, both locations plus the name.
                            ' Example with location-first off: two Lamps located in Kitchen and
                            ' Den become "Kitchen Lamp" and "Den Lamp".
                            If dvc.HSVoiceCommand <> "" Then
                                actualname = dvc.HSVoiceCommand
                            Else
                                Dim bnamedup As Boolean = False
                                Dim de2 As DictionaryEntry
                                Dim dvl As DeviceClass
                                ' First pass compares trimmed names against every other
                                ' discoverable device.
                                For Each de2 In roots
                                    dvl = CType(de2.Value, DeviceClass)
                                    If dvl.HSRef <> dvc.HSRef Then
                                        If dvc.HSName.Trim = dvl.HSName.Trim Then
                                            bnamedup = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                If bnamedup = False Then        'good very simple, name all
                                    actualname = dvc.HSName.Trim
                                Else
                                    bnamedup = False
                                    For Each de2 In roots
                                        dvl = CType(de2.Value, DeviceClass)
                                        If dvl.HSRef <> dvc.HSRef Then      'try using the location
                                            ' The second pass adds the location that is not shown
                                            ' first: location 2 when location-first is set,
                                            ' location 1 otherwise. The same choice builds the
                                            ' name at 1886.
                                            If bLocationFirst Then
                                                If dvc.HSLocation2.Trim & " " & dvc.HSName.Trim = dvl.HSLocation2.Trim & " " & dvl.HSName.Trim Then
                                                    bnamedup = True
                                                    Exit For
                                                End If
                                            Else
                                                If dvc.HSLocation.Trim & " " & dvc.HSName.Trim = dvl.HSLocation.Trim & " " & dvl.HSName.Trim Then
                                                    bnamedup = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                    If bnamedup = False Then        'second simplest, name location/name
                                        If bLocationFirst Then
                                            actualname = dvc.HSLocation2 & " " & dvc.HSName
                                        Else
                                            actualname = dvc.HSLocation & " " & dvc.HSName
                                        End If
                                    Else        'third simplest, name locatio1 and location2/name
                                        If bLocationFirst Then
                                            actualname = dvc.HSLocation & " " & dvc.HSLocation2 & " " & dvc.HSName
                                        Else
                                            actualname = dvc.HSLocation2 & " " & dvc.HSLocation & " " & dvc.HSName
                                        End If
                                    End If
                                End If
                            End If

                            If bLocationFirst Then
                                locname = dvc.HSLocation & " " & dvc.HSLocation2
                            Else
                                locname = dvc.HSLocation2 & " " & dvc.HSLocation
                            End If

                            dv = New DiscoveredAppliance
                            dv.applianceId = dvc.HSRef.ToString
                            dv.manufacturerName = "HomeSeer"
                            dv.modelName = "None"
                            ' An empty final name, for example a blank name with no voice command,
                            ' skips the device entirely.
                            If actualname = "" Then Continue While
                            dv.friendlyName = actualname
                            dv.friendlyDescription = dvc.HSName & " in " & locname & ", connected via HomeSeer"
                            ' InvalidValue on the device marks it unreachable in the discovery
                            ' reply.
                            If dvc.InvalidValue Then
                                dv.isReachable = False
                            Else
                                dv.isReachable = True
                            End If
                            dv.additionalApplianceDetails.fullApplianceId = dvc.HSRef.ToString

                            If bAddparent Then
                                'control vars for echo z-wave thermostats
                                dv.actions.Add("incrementTargetTemperature")
                                dv.actions.Add("decrementTargetTemperature")
                                dv.actions.Add("setTargetTemperature")
                            Else
                                controles = CAPIGetAllControls(dvc, True)
                                ' bAdd is reset once and becomes True at the first supported
                                ' control. It is not reset again, and each action is added only
                                ' once thanks to the Contains checks.
                                bAdd = False
                                For Each co As CAPI.CAPIControl In controles
                                    If co.ControlUse = ePairControlUse._On Or co.ControlUse = ePairControlUse._Off _
                                            Or co.ControlUse = ePairControlUse._Dim _
                                            Or co.ControlUse = ePairControlUse._ThermFanAuto _
                                            Or co.ControlUse = ePairControlUse._ThermFanOn _
                                            Or co.ControlUse = ePairControlUse._HeatSetPoint _
                                            Or co.ControlUse = ePairControlUse._CoolSetPoint Then
                                        bAdd = True
                                    End If
                                    If bAdd Then
                                        Select Case co.ControlUse
                                            Case ePairControlUse._On
                                                If Not dv.actions.Contains("turnOn") Then
                                                    dv.actions.Add("turnOn")
                                                End If
                                            Case ePairControlUse._Off
                                                If Not dv.actions.Contains("turnOff") Then
                                                    dv.actions.Add("turnOff")
                                                End If
                                            Case ePairControlUse._Dim
                                                If Not dv.actions.Contains("setPercentage") Then
                                                    dv.actions.Add("setPercentage")
                                                    dv.actions.Add("incrementPercentage")
                                                    dv.actions.Add("decrementPercentage")
                                                End If
                                            Case ePairControlUse._HeatSetPoint, ePairControlUse._CoolSetPoint
                                                If Not dv.actions.Contains("incrementTargetTemperature") Then
                                                    dv.actions.Add("incrementTargetTemperature")
                                                    dv.actions.Add("decrementTargetTemperature")
                                                    dv.actions.Add("setTargetTemperature")
                                                End If
                                            Case ePairControlUse._ThermFanAuto
                                                If Not dv.actions.Contains("turnOff") Then
                                                    dv.actions.Add("turnOff")
                                                End If
                                            Case ePairControlUse._ThermFanOn
                                                If Not dv.actions.Contains("turnOn") Then
                                                    dv.actions.Add("turnOn")
                                                End If
                                        End Select
                                    End If
                                Next

                            End If

                            ' Z-Wave roots keep the bAdd value set before this branch. Other
                            ' devices are added only if some control qualified.
                            If bAdd Then
                                echo.payload.discoveredAppliances.Add(dv)
                            End If

                        End If
                    End If
                Catch

                End Try
            End While

            ' The header marks the reply as a DiscoverAppliancesResponse in the Discovery
            ' namespace with payload version 2.
            echo.header.messageId = System.Guid.NewGuid.ToString
            echo.header.name = "DiscoverAppliancesResponse"
            echo.header.[namespace] = "Alexa.ConnectedHome.Discovery"
            echo.header.payloadVersion = "2"

            Dim as2 As New JavaScriptSerializer()
            s = as2.Serialize(echo)

            Return s
        Catch ex As Exception
            WriteMon("Error", "Problem serializing data for JSON request (Echo discovery):  " & ex.Message)
            Return "{ ""Response"":""Error, getting device control"" }"
        End Try
    End Function

#End Region
#Region "All Structures used with JSONAPI"

    Private Class DeviceChangeInfo
        ''' <summary>
        ''' Client id kept alongside the time; dtLastRequest is the mark that JSONGetDevicesChanged
        ''' compares device change times against.
        ''' </summary>
        Public sguid As String = ""
        Public dtLastRequest As DateTime
    End Class
    Private Class DevicesChanged
        ''' <summary>
        ''' Serialized as the refs array listing changed device references.
        ''' </summary>
        Public refs As New ArrayList
    End Class
    Private Class CLSSession
        ''' <summary>
        ''' Session reply shape. Version is fixed at "1.0", and userPermissions carries the
        ''' permission block filled by getsessionconfig.
        ''' </summary>
        Public Version As String = "1.0"
        Public hsVersion As String
        Public isLocation1First As Boolean
        Public useLocation2 As Boolean
        Public location1Label As String = ""
        Public location2Label As String = ""
        Public username As String = ""
        Public userPermissions As CLSPermissions
    End Class
    Private Class CLSPermissions
        ''' <summary>
        ''' Raw Rights bits of the user. user_permissions_valid is True only when a matching user
        ''' record supplied them.
        ''' </summary>
        Public user_permissions As Integer
        Public user_permissions_valid As Boolean
        Public eventAccess As Boolean
        Public cameraAdd As Boolean
    End Class
    <Serializable> Public Class DeviceInformation
        ''' <summary>
        ''' Reply shape of JSONGetDeviceInformation. Name and Version are fixed texts that identify
        ''' the payload.
        ''' </summary>
        Public Name As String = "Device Information"
        Public Version As String = "1.0"
        Public Count As Integer
        Public TimeLastDeviceAdded As DateTime
        Public TimeLastDeviceRemoved As DateTime
    End Class


    'Echo stuff
    Public Class Header
        ''' <summary>
        ''' The serializer uses property names as JSON keys, so their lower-case spelling is part of
        ''' the reply format. namespace is bracketed because Namespace is a VB keyword.
        ''' </summary>
        Public Property messageId As String
        Public Property [namespace] As String
        Public Property name As String
        Public Property payloadVersion As String
    End Class
    Public Class AdditionalApplianceDetails
        Public Property fullApplianceId As String = ""
    End Class

    Public Class DiscoveredAppliance
        ''' <summary>
        ''' Each property has a default, so an unfilled field still serializes: empty strings,
        ''' version "0", reachable True, and an empty action list for JSONEchoDiscovery to fill.
        ''' </summary>
        Public Property applianceId As String = ""
        Public Property manufacturerName As String = ""
        Public Property modelName As String = ""
        Public Property version As String = "0"
        Public Property friendlyName As String = ""
        Public Property friendlyDescription As String = ""
        Public Property isReachable As Boolean = True
        Public Property actions As New List(Of String)
        Public Property additionalApplianceDetails As New AdditionalApplianceDetails()
    End Class
    Public Class Payload
        ''' <summary>
        ''' Starts as an empty list, so a discovery with no qualifying devices still returns a
        ''' well-formed payload.
        ''' </summary>
        Public Property discoveredAppliances As New List(Of DiscoveredAppliance)
    End Class
    Public Class DiscoveredDevices
        Public Property header As New Header()
        ''' <summary>
        ''' Both parts are created up front, so JSONEchoDiscovery can assign header fields and
        ''' append appliances without null checks.
        ''' </summary>
        Public Property payload As New Payload()
    End Class

    <Serializable>
    Friend Class CategoryList
        ''' <summary>
        ''' Stays empty until JSONGetCategories has copied every category, then becomes "ok".
        ''' </summary>
        Public Response As String = "" 'Error, ok


        Public Property Categories() As List(Of clsCategoryManager.category) = New List(Of clsCategoryManager.category)
    End Class
#End Region

#Region "JSON helper methods"
    ''' <summary>
    ''' Resolves the html folder and the candidate path to absolute form and checks that the
    ''' candidate starts with the folder plus a trailing separator, ignoring case. The trailing
    ''' separator stops a sibling such as html2 from passing as inside html. Example:
    ''' html\..\other.txt resolves outside the folder and gives False. Any path error also gives
    ''' False.
    ''' </summary>
    Private Shared Function IsInsideHtmlFolder(ByVal serverpath As String) As Boolean
        Try
            Dim basePath As String = IO.Path.GetFullPath(Global_Utils.FixPath(gExePath & "\html\"))
            If Not basePath.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then basePath &= IO.Path.DirectorySeparatorChar
            Dim fullPath As String = IO.Path.GetFullPath(serverpath)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 for Nothing. It parses with the invariant culture first, so "1.5" reads as 1.5 on
    ''' any system.
    ''' </summary>
    Private Shared Function ParseDouble(ByVal value As String) As Double

        Dim result As Double
        If value Is Nothing Then
            Return 0.0
        End If

        Try
            result = Double.Parse(value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture.NumberFormat)
        Catch ex As FormatException
            ' On a format error it retries with the current culture and logs a deprecation warning
            ' when plugin debugging is on. Example: "1,5" gives 1.5 where the culture uses a comma
            ' for decimals, but 15 where the comma is a thousands separator. If this parse also
            ' fails, its exception propagates to the caller.
            Dim mydoubl = Double.Parse(value)
            If PluginDebug Then WriteMon(ELogType.Warning, "HomeSeer", "The JSON API expects numbers to be formatted using the invariant culture. Using ',' for decimal separators is deprecated and should be switched to '.'")
            Return mydoubl
        End Try

        Return result
    End Function
#End Region

End Class
End Namespace
