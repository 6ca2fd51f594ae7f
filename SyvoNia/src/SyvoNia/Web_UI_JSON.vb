Option Explicit On
Imports HomeSeer.PluginSdk.Devices
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk.Logging
Imports System.Net
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Reflection

Namespace SyvoNia
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class Web_UI_JSON
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
        '    'clsPageBuilder contains a reference to homeseer object
        '    'clsPageBuilder is inherited by all pages for web

        Public Const PAGE_NAME = "json"

        Public SpeakPhrase As String = "" 'when the speak cmd is sent, a response can be set here. will be sent to requesting web app
        Sub New(ByVal pagename As String)
            MyBase.New(pagename)
        End Sub
        Public Overrides Function GetPage(ByRef state As Scheduler.StateObject, ByVal queryString As String) As String
            'HS will call this function for the corresponding page built.
            'for a json request, build a string similar to if you are creating a web page
            Dim stb As New System.Text.StringBuilder

            Me.ContentType = "application/json"

            If Global_Vars.gAllowJSONRequests = False Then
                Return "{ ""Response"":""Error, json disabled in HomeSeer"" }"
            End If

            'if this is not handled here, fall over to JSON v2
            If state.Link.ToLower.Contains("/json?") = False Then
                Return clsJSONV2.HandleV2Query(state, queryString)
            End If

            If (Global_Vars2.gDebug And DEBUG_JSON) = DEBUG_JSON Then WriteMon("DEBUG JSON", "Query: " & Regex.Replace(If(queryString, ""), "((?:^|&)(?:pass|password|passold|token)=)[^&]*", "$1***", RegexOptions.IgnoreCase))
            'request=
            'request values:
            'speak - pass phrase to speak in parameter named phrase
            Dim collection As Collections.Specialized.NameValueCollection = Nothing
            Dim requestValue As String
            Dim src As String
            Dim tok As String
            If queryString <> "" Then
                collection = HttpUtility.ParseQueryString(queryString)
            Else
                collection = New Collections.Specialized.NameValueCollection
            End If
            src = collection.Item("source")
            If StringIsNullOrEmpty(src) Then
                src = ""
            End If
            tok = collection.Item("token")
            If StringIsNullOrEmpty(tok) Then
                tok = ""
            End If

            Dim dv = collection.Item("ref")
            If dv Is Nothing Then
                dv = collection.Item("devref")
            End If

            Dim usr As String = ""
            Dim pass As String = ""
            Me.GetUserPassFromHeader(state, usr, pass)
            If StringIsNullOrEmpty(usr) Then
                usr = collection.Item("user")
            End If
            If StringIsNullOrEmpty(pass) Then
                pass = collection.Item("pass")
            End If
            If usr Is Nothing Then usr = ""
            If pass Is Nothing Then pass = ""
            Dim waitfordevicechange As Boolean
            If collection.Item("waitfordevicechange") IsNot Nothing Then
                Try
                    waitfordevicechange = Convert.ToBoolean(collection.Item("waitfordevicechange"))
                Catch ex As Exception

                End Try
            End If

            If usr = "" Then
                GetUserPassFromHeader(state, usr, pass)
            End If
            requestValue = ""
            If Not StringIsNullOrEmpty(collection("request")) Then requestValue = collection.Item("request")
            If requestValue.ToLower <> "hsversion" AndAlso Not (tok <> "" And state.MYHSClientID <> Nothing) Then
                If tok <> "" And state.MYHSClientID = Nothing Then
                    WriteMon(ELogType.Warning, "HomeSeer", "JSON request from remote server dropped due to containing a token but was not sourced from MyHS")
                    Return "{ ""Response"":""Error, invalid credentials"" }"
                End If
                If usr <> "" AndAlso Not CheckUserExists(usr, pass) Then
                    WriteMon(ELogType.Warning, "HomeSeer", "Remote user " & usr & " does not have access to the system. Add the user to the Users tab in setup to grant this user access.")
                    Return "{ ""Response"":""Error, invalid credentials. CODE 403"" }"
                End If
            End If

            Dim voiceonly As Boolean
            If collection.Item("voiceonly") Is Nothing Then
                voiceonly = False
            Else
                Try
                    voiceonly = Convert.ToBoolean(collection.Item("voiceonly"))
                Catch ex As Exception

                End Try
            End If

            If Not (collection Is Nothing) Then
                Select Case collection.Item("request")
                    Case "", Nothing
                        Return "{ ""Response"":""Error, request missing"" }"
                End Select
                Select Case collection.Item("request").ToLower
                    '''''''''''''''''
                    'special cases  |
                    '''''''''''''''''
                    Case "myhslog" 'myhs creates an action that basically writes a string to homeseer log
                        Dim sMsg As String = collection.Item("message")
                        Dim sLogType As String = If(collection.Item("logtype"), "")
                        If sMsg IsNot Nothing AndAlso Global_Vars2.myhs IsNot Nothing AndAlso Global_Vars2.myhs.MyHSConnection IsNot Nothing Then
                            Select Case sLogType.ToLower
                                Case "error"
                                    WriteMon(ELogType.Error, "MyHS", sMsg)
                                Case "warning"
                                    WriteMon(ELogType.Warning, "MyHS", sMsg)
                                Case "debug"
                                    WriteMon(ELogType.Debug, "MyHS", sMsg)
                                Case Else
                                    WriteMon(ELogType.Info, "MyHS", sMsg)
                            End Select
                        End If
                        Return "{ ""Response"":""OK"" }"
                    Case "triggerdevicestatusreport"
                        Try
                            If Global_Vars2.myhs IsNot Nothing AndAlso Global_Vars2.myhs.MyHSConnection IsNot Nothing Then
                                Global_Vars2.myhs.MyHSConnection.SendDeviceChangeAll()
                            End If
                        Catch ex As Exception
                        End Try
                    Case "getallevents"
                        Try
                            Dim lEvents As List(Of Scheduler.Classes.EventClass)
                            lEvents = New List(Of Scheduler.Classes.EventClass)(Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types"))
                            Return Global_Vars2.HSDB.SerializeToJsonObject(Of List(Of Scheduler.Classes.EventClass))(lEvents)
                        Catch ex As Exception

                        End Try
                    Case "getsessionconfig"
                        'this is a rest api call, not an action call, so no responses are needed
                        Return clsJSON.getsessionconfig(state, usr)
                    Case "backup"
                        Select Case collection.Item("operation")
                            Case "start"
                                Try
                                    Dim zipFile As String = Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\Temp\" & System.IO.Path.GetFileName(Global_Vars.gConfigFilename) & ".zip")
                                    Global_Utils.CreateFromDirectoryLocal(Global_Vars.gConfigFilename, zipFile, System.IO.Compression.CompressionLevel.Fastest, False, System.Text.Encoding.UTF8, Function(fileName) True)
                                    Dim fileData As Byte() = System.IO.File.ReadAllBytes(zipFile)
                                    System.IO.File.Delete(zipFile)
                                    Dim returnValue As New BackupData
                                    returnValue.operation = "start"
                                    returnValue.filename = System.IO.Path.GetFileName(zipFile)
                                    returnValue.bytes_left = 0
                                    returnValue.data = Convert.ToBase64String(fileData)
                                    Dim backupSerializer As New JavaScriptSerializer With {.MaxJsonLength = 50000000}
                                    Return backupSerializer.Serialize(returnValue)
                                Catch ex As Exception
                                    Return "{ ""Response"":""Error, backup failed: " & ex.Message & """ }"
                                End Try
                            Case Else
                                Return "{ ""Response"":""Error, bad operation"" }"
                        End Select
                    Case "checkversion"
                        Try
                            Dim newversion As String = ""
                            Dim updateavailable = Global_Utils.CheckUpdateAvailable(newversion)
                            Return "{ ""Response"":""" & updateavailable & """ }"
                        Catch ex As Exception

                        End Try
                    Case "updatehs"
                        Try
                            Global_Utils.UpdateNow(False)
                            Return "{ ""Response"":""OK"" }"
                        Catch ex As Exception

                        End Try
                    Case "removecamera"
                        Dim camid As String = collection.Item("camid")
                        If Scheduler.Global_Vars2.HST_Server IsNot Nothing AndAlso Scheduler.Global_Vars2.HST_Server.FoscamAccess IsNot Nothing AndAlso Scheduler.Global_Vars2.HST_Server.FoscamAccess.RemoveCamera(camid) Then
                            Return "{ ""Response"":""OK"" }"
                        End If
                        Return "{ ""Response"":""Error, Camera not found"" }"
                    Case "pancamera"
                        Return clsJSON.PanCamera(collection)
                    Case "getcamerasnapshot"
                        Dim camid As String = collection.Item("camid")
                        If camid Is Nothing Then camid = ""
                        If camid = "" Then Return "{ ""Response"":""Error, No camera specified"" }"
                        Dim camSnapshot As New CameraDescripion With {.ID = camid}
                        Dim img As Byte()
                        Try
                            Dim timer As New Stopwatch
                            If Scheduler.Global_Vars2.HST_Server IsNot Nothing AndAlso Scheduler.Global_Vars2.HST_Server.FoscamAccess IsNot Nothing Then
                                If Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList.Count > 0 Then
                                    For Each entry As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList
                                        Dim oFinderCamera As Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc = CType(entry.Value, Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc)
                                        If CType(oFinderCamera, Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc).CamMAC = camid Then
                                            If CType(oFinderCamera, Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc).CamHasMJPEGStream Then
                                                img = CType(oFinderCamera, Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc).GetMJPEGImage(PAGE_NAME, 0, 0)
                                            Else
                                                Dim mycontrolimagerequest As New Scheduler.HSPI_HSTOUCH.HSTServer.MyWebDownloadFile
                                                img = mycontrolimagerequest.DownloadData(Scheduler.Global_Vars2.HST_Server.FoscamAccess.GetURL(oFinderCamera))
                                            End If
                                            camSnapshot.Name = oFinderCamera.CamName
                                            If img IsNot Nothing Then
                                                camSnapshot.SnapShot = Convert.ToBase64String(img)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                                For Each entry As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.CamList
                                    Dim oManualCamera As Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual = CType(entry.Value, Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual)
                                    If CType(oManualCamera, Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual).CamID = camid Then
                                        If CType(oManualCamera, Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual).CamHasMJPEGStream Then
                                            img = CType(oManualCamera, Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual).GetMJPEGImage(PAGE_NAME, 0, 0)
                                        Else
                                            Dim mycontrolimagerequest As New Scheduler.HSPI_HSTOUCH.HSTServer.MyWebDownloadFile
                                            img = mycontrolimagerequest.DownloadData(Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.GetURL(oManualCamera.CamName))
                                        End If
                                        camSnapshot.Name = oManualCamera.CamName
                                        If CType(oManualCamera, Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual).CamURLPanDownStart = "" Then
                                            camSnapshot.SupportsPanTilt = False
                                        End If
                                        If img IsNot Nothing Then
                                            camSnapshot.SnapShot = Convert.ToBase64String(img)
                                        End If
                                    End If
                                Next
                            End If


                            Dim oJSONSerializer As New JavaScriptSerializer
                            Dim strPage: strPage = oJSONSerializer.Serialize(camSnapshot)
                            Return strPage
                        Catch ex As Exception
                            WriteMon("Error", "Error getting camera snapshot from JSON request: " & ex.Message)
                        End Try
                        Return "{ ""Response"":""Error, getting camera snapshot from JSON request"" }"
                    Case "getcameras" 'will generate a camera list with info that is probably in camera xml files
                        Try
                            If Not Global_Vars.gHSTouchEnabled Then
                                Return "{ ""Response"":""Error, HSTouch disabled"" }"
                            End If
                            Dim oTimer As New Stopwatch
                            Dim camsResponse As New CameraList
                            oTimer.Start()
                            If Scheduler.Global_Vars2.HST_Server IsNot Nothing AndAlso Scheduler.Global_Vars2.HST_Server.FoscamAccess IsNot Nothing Then
                                If Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList.Count > 0 Then
                                    For Each entry As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.FoscamAccess.CamList
                                        Dim oFinderCamera As Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc = CType(entry.Value, Scheduler.HSPI_HSTOUCH.FoscamFinder.CamDesc)
                                        Dim newcamera As New CameraDescripion With {.Name = oFinderCamera.CamName, .ID = oFinderCamera.CamMAC}
                                        Try
                                            newcamera.MyHSCam = Convert.ToBoolean(Scheduler.Global_Utils.GetSettingWithFile("", "Cameras", "myhscam_" & oFinderCamera.CamMAC, "False", "hspi_HSTouch.ini"))
                                        Catch ex As Exception

                                        End Try
                                        camsResponse.Cameras.Add(newcamera)
                                    Next
                                End If
                                For Each entry As DictionaryEntry In Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.CamList
                                    Dim oManualCamera As Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual = CType(entry.Value, Scheduler.HSPI_HSTOUCH.ManualCamera.CamDescManual)
                                    Dim newcamera As New CameraDescripion With {.SnapShot = oManualCamera.CamURL, .Name = oManualCamera.CamName, .ID = oManualCamera.CamID, .MyHSCam = oManualCamera.MyHSCam}
                                    If oManualCamera.CamURLPanDownStart = "" Then
                                        newcamera.SupportsPanTilt = False
                                    End If
                                    camsResponse.Cameras.Add(newcamera)
                                Next
                            End If
                            Dim oJSONSerializer As New JavaScriptSerializer
                            Return oJSONSerializer.Serialize(camsResponse)
                        Catch ex As Exception
                            WriteMon("Error", "Error generating camera list from JSON request: " & ex.Message)
                        End Try
                        Return "{ ""Response"":""Error, getting camera list"" }"
                    Case "updateplugin" 'will queue a plugin for download and install. plugin must be in the main site list file
                        Dim plugname As String = collection.Item("plugin")
                        Try
                            Dim ret = WebUIInterfaces.AddPluginToDownload(plugname)
                            If Not ret Then
                                Return "{ ""Response"":""Error, plugin not found"" }"
                            End If
                            UpdaterUtils.UpdaterStartDownloads()
                            Dim oTimer As New Stopwatch
                            oTimer.Start()
                            Do
                                System.Threading.Thread.Sleep(100)
                            Loop While (UpdaterUtils.DownloadInProgress And oTimer.ElapsedMilliseconds < 30000)
                            If oTimer.ElapsedMilliseconds >= 30000 Then
                                Return "{ ""Response"":""Error, timeout waiting for plugin to install"" }"
                            End If
                            Return "{ ""Response"":""Success, plugin install completed"" }"
                        Catch ex As Exception

                        End Try
                    Case "plugindisable"
                        Dim Response As String = ""
                        Try
                            Dim plugname = collection("plugid")
                            If plugname Is Nothing Then
                                Response = "Error, missing plugid"
                            Else
                                Response = UpdaterV2.SetPluginState(plugname, False)
                                If Response = "" Then
                                    Response = "Success"
                                End If
                            End If
                        Catch ex As Exception
                            Response = "Error," & ex.Message
                        End Try
                        Return "{ ""Response"":""" & Response & """ }"
                    Case "pluginenable"
                        Dim Response As String = ""
                        Try
                            Dim plugname = collection("plugid")
                            If plugname Is Nothing Then
                                Response = "Error, missing plugid"
                            Else
                                Response = UpdaterV2.SetPluginState(plugname, True)
                                If Response = "" Then
                                    Response = "Success"
                                End If
                            End If
                        Catch ex As Exception
                            Response = "Error," & ex.Message
                        End Try
                        Return "{ ""Response"":""" & Response & """ }"
                    Case "pluginlist"
                        'starts the updater process to receive the latest plugin versions available to download
                        'iterates through the plugin list and compares to plugin file name and version number
                        'compiles a list of plugin with updates available and returns json
                        Try
                            Dim oPlug As Scheduler.Classes.clsPlugInfo = Nothing
                            Dim oTimer As New Stopwatch
                            oTimer.Start()
                            WebUIInterfaces.StartUpdaterProcess()
                            Do
                                System.Threading.Thread.Sleep(100)
                            Loop While (WebUIInterfaces.UpdaterFetchInProgress And oTimer.ElapsedMilliseconds < 40000)
                            If WebUIInterfaces.UpdaterFetchInProgress Then
                                Return "{ ""Response"":""Error, updater timeout"" }"
                            End If
                            Dim plugList As New PluginList
                            For i As Integer = 0 To Global_Vars2.gHSPI.TifList.Count - 1
                                oPlug = CType(Global_Vars2.gHSPI.TifList.GetByIndex(i), Scheduler.Classes.clsPlugInfo)
                                Dim plugToAdd As New PluginInfo With {.Name = oPlug.PluginName, .Version = Global_Utils.GetVersionInfo(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\" & oPlug.FileName))}
                                Dim control = WebUIInterfaces.CheckUpdateAvailable(oPlug.FileName, oPlug.PlugVersion)
                                If control IsNot Nothing Then
                                    plugToAdd.VersionAvailable = control.LineSource(3)
                                    plugToAdd.UpdateAvailable = True
                                End If
                                plugList.Plugins.Add(plugToAdd)
                            Next
                            Dim oJSONSerializer As New JavaScriptSerializer
                            Return oJSONSerializer.Serialize(plugList)
                        Catch ex As Exception
                            Return "{ ""Response"":""Error, getting plugin list:" & ex.Message & """ }"
                        End Try
                    Case "register"
                        Dim license As String = collection.Item("license")
                        Dim lpass As String = collection.Item("password")
                        Dim lOldLicense As String = collection.Item("licenseold")
                        Dim lOldPass As String = collection.Item("passold")
                        Dim lError As Integer
                        Dim lVRActions As Boolean
                        If lOldLicense <> "" Then
                            lError = Scheduler.clsRegister.DoRegisterInternet(Scheduler.mdlComm.eHSJSON_Action.HomeSeer_Upgrade, "valbedex", license, lpass, "", lOldLicense, lOldPass, "", "", "", 0, lVRActions, "", "", Nothing)
                        Else
                            lError = Scheduler.clsRegister.DoRegisterInternet(Scheduler.mdlComm.eHSJSON_Action.register, "valbedex", license, lpass, "", lOldLicense, lOldPass, "", "", "", 0, lVRActions, "", "", Nothing)
                        End If
                        If lError <> Scheduler.clsRegister.ProcessRegResponse.success Then
                            Return "{ ""Response"":""Error, Registration error " & Scheduler.clsRegister.LastErrorString & """ }"
                        End If
                        Return "{ ""Response"":""Registration successful"" }"
                    Case "echocontrol"
                        Dim cmd As String = collection.Item("command")
                        Dim command_ref As String = collection.Item("ref")                  ' holds the device reference number ie. X10 Address
                        Dim command_value As String = collection.Item("value")        ' holds the value to change to ie. On 
                        Dim command_type As String = collection.Item("type")
                        Dim command_unit As String = collection.Item("unit")              ' holds the unit number, used for indexing into the array of data from homeseer, if supplied.
                        Return clsJSON.JSONEchoControl(cmd, command_value, command_type, command_unit, command_ref) & vbCrLf
                    Case "echodevicediscovery"
                        Return clsJSON.JSONEchoDiscovery(collection.Item("version"), usr, pass) & vbCrLf
                    Case "echohealthcheck"
                        'passes back the host name, os version, and services running (old ones)
                        Return clsJSON.JSONEchoHealthCheck()
                    Case "voicecommand"
                        SpeakPhrase = "" 'reset the speakphrase
                        Dim phrase As String = collection.Item("phrase")
                        If phrase Is Nothing Then phrase = ""
                        If phrase = "" Then
                            Return "{ ""Response"":""Error, bad request: no phrase"" }"
                        Else
                            Try
                                Global_Vars2.gLegacyVR.RecognizeRaw(phrase, "json", "", usr, collection.Item("deviceid"), collection.Item("source"))
                            Catch ex As Exception
                                Return "{ ""Response"":""Error, bad request:" & ex.Message & """ }"
                            End Try
                            Return "{ ""Response"":""" & SpeakPhrase & """ }"
                        End If
                    Case "pluginfunction"
                        Dim functionReturn As String = ""
                        Try
                            Dim sFunction As String = collection.Item("function")
                            Dim sPlugin As String = collection.Item("plugin")
                            If sPlugin IsNot Nothing And sFunction IsNot Nothing Then
                                Dim sInstance As String = collection.Item("instance")
                                If sInstance Is Nothing Then sInstance = ""
                                Dim i As Integer = 1
                                Dim params() As Object = Nothing
                                Dim param As Object

                                Do : param = collection.Item("p" & i.ToString)
                                    If param Is Nothing Then Exit Do
                                    ReDim Preserve params(i - 1)
                                    params(i - 1) = param
                                    i += 1
                                Loop
                                functionReturn = CStr(Global_Vars2.hsiface.PluginFunction(sPlugin, sInstance, sFunction, params))
                                If functionReturn Is Nothing Then functionReturn = ""
                            End If
                        Catch ex As Exception
                            WriteMon("Error", "In JSON request pluginfunction: " & ex.Message)
                        End Try
                        If functionReturn.StartsWith("[") Or functionReturn.StartsWith("{") Then
                            Return functionReturn
                        Else
                            Return "{ ""Response"":""" & functionReturn & """ }"
                        End If
                    Case "getdeviceschanged"
                        Return clsJSON.JSONGetDevicesChanged(collection.Item("devicechangeid"), usr)
                    Case "getdeviceinfo"
                        Return clsJSON.JSONGetDeviceInformation()
                    Case "getstatus"
                        Dim everythingValue As String = collection.Item("everything")
                        Dim everything As Boolean
                        Dim compress As Boolean

                        Dim cmpValue As String = collection.Item("compress")
                        Dim deviceonly As Boolean
                        Dim excludeevents As Boolean
                        If everythingValue Is Nothing Then
                            everything = False
                        Else
                            Try
                                everything = Convert.ToBoolean(everythingValue)
                            Catch ex As Exception

                            End Try
                        End If
                        If cmpValue Is Nothing Then
                            compress = False
                        Else
                            Try
                                compress = Convert.ToBoolean(cmpValue)
                            Catch ex As Exception

                            End Try
                        End If

                        If Not StringIsNullOrEmpty(collection("deviceonly")) AndAlso collection("deviceonly").ToLower = "true" Then
                            deviceonly = True
                        End If
                        If Not StringIsNullOrEmpty(collection("excludeevents")) Then
                            Try
                                excludeevents = Convert.ToBoolean(collection("excludeevents"))
                            Catch ex As Exception

                            End Try
                        End If
                        Return clsJSON.JSONGetDeviceStatus(dv, collection("location1"), collection("location2"), voiceonly, usr, pass, everything, compress, deviceonly, excludeevents, src) & vbCrLf
                    Case "getcontrol2"
                        Return clsJSON.JSONGetControl(dv, CInt(collection("controluse")), usr, pass, True) & vbCrLf
                    Case "getcontrol"
                        Return clsJSON.JSONGetControl(dv, CInt(collection("controluse")), usr, pass, False) & vbCrLf
                    Case "setdevicestatus"
                        'expects dv to be the device ref and value
                        'boolean val = setbystring parameter
                        'boolean val = setbyvalue parameter
                        Dim withString As Boolean
                        Dim withValue As Boolean
                        If collection.AllKeys.Contains("string") Then
                            withString = True
                        End If
                        If collection.AllKeys.Contains("value") Then
                            withValue = True
                        End If
                        Return clsJSON.JSONSetDeviceStatus(dv, collection("value"), collection("string"), collection("source"), usr, pass, withValue, withString)
                    Case "controldevicebycontroluse"
                        Return clsJSON.JSONDeviceControlByControlUse(dv, Convert.ToInt32(collection("controluse")), CInt(collection("value")), collection("String"))
                    Case "controldevicebyvalue"
                        Return clsJSON.JSONDeviceControlByValue(dv, collection("value"), collection("source"), usr, pass, waitfordevicechange) & vbCrLf
                    Case "controldevicebylabel"
                        Return clsJSON.JSONDeviceControlByLabel(dv, collection("label"), collection("source"), usr, pass, waitfordevicechange) & vbCrLf
                    Case "controldevicebyindex"
                        Return clsJSON.JSONDeviceControlByCCIndex(dv, collection("String"), collection("value"), collection("ccindex"), collection("source"), usr, pass, waitfordevicechange)
                    Case "getevents"
                        Return clsJSON.JSONGetEvents(collection("group"), voiceonly, collection("source"), usr) & vbCrLf
                    Case "runevent"
                        Return clsJSON.JSONRunEvent(collection("group"), collection("name"), collection("id"), collection("source"), usr) & vbCrLf
                    Case "getcounter"
                        Return clsJSON.JSONGetCounter(collection("counter")) & vbCrLf
                    Case "speak"
                        Return clsJSON.JSONSpeak(collection("phrase"), collection("host"), collection("source")) & vbCrLf
                    Case "getsetting"
                        Return clsJSON.JSONGetSetting(collection("setting")) & vbCrLf
                    Case "getlocations"
                        Return clsJSON.JSONGetLocations(state.UserName) & vbCrLf
                    Case "setdeviceproperty"
                        Return clsJSON.JSONSetDeviceProperty(dv, collection("property"), collection("value")) & vbCrLf
                    Case "hsversion"
                        Return "{ ""Response"":""" & Scheduler.Global_Vars.EXEVersion & """ }"
                    Case "pluginversion"
                        Dim pluginname As String = collection.Item("plugin")
                        Dim version As String = ""
                        If pluginname <> "" Then
                            Try
                                Dim tmpIO As Scheduler.Classes.clsPlugInfo = Nothing
                                For i As Integer = 0 To Scheduler.PluginUtil.IOobjs.Count - 1
                                    If Scheduler.PluginUtil.IOobjs.Values(i).PluginName.ToLower = pluginname.ToLower Then
                                        For z As Integer = 0 To Global_Vars2.gHSPI.TifList.Count - 1
                                            tmpIO = CType(Global_Vars2.gHSPI.TifList.GetByIndex(z), Scheduler.Classes.clsPlugInfo)
                                            If tmpIO.PluginName.ToLower = pluginname.ToLower Then
                                                version = tmpIO.PlugVersion
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next
                            Catch ex As Exception
                                Return "{ ""Response"":""error getting plugin version:" & ex.Message & """ }"
                            End Try
                            If version = "" Then
                                Return "{ ""Response"":""error, plugin not running"" }"
                            Else
                                Return "{ ""Response"":""" & version & """ }"
                            End If
                        Else
                            Return "{ ""Response"":""error, plugin not found"" }"
                        End If
                    Case "getimage"
                        'expects path to be a query string parameter
                        'the path should be something like default\images\image.png that is returned in the getstatus json command, within the control (if any)
                        Return clsJSON.JSONGetImage(collection("path")) ' do not add vbCrLf as it messes up the image payload
                    Case "getcategories"
                        Return clsJSON.JSONGetCategories() ' do not add vbCrLf as it messes up the ajax response
                    Case "getsysteminfo"
                End Select
            End If
            Return "{ ""Response"":""Error, bad request"" }"
        End Function
        Private Sub GetUserPassFromHeader(ByRef state As Scheduler.StateObject, ByRef user As String, ByRef pass As String)
            Dim uhdr As String
            Dim ucx As Integer
            Dim array() As String
            Try
                For Each uhdr In state.hdrs

                    If InStr(1, UCase(uhdr), "AUTHORIZATION") <> 0 Then
                        ucx = InStr(1, UCase(uhdr), "BASIC")
                        If ucx <> 0 Then
                            ' get userid and password from header
                            Dim auth As String
                            Dim bteSixtyFour() As Byte
                            auth = Mid$(uhdr, ucx + 6) ' userid and pass encoded base 64 and colon separated

                            bteSixtyFour = System.Convert.FromBase64String(auth.Trim)
                            array = Split(System.Text.Encoding.Default.GetString(bteSixtyFour, 0, bteSixtyFour.Length), ":")
                            user = array(0)
                            pass = array(1)
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub
        Public Overrides Function postBackProc(ByRef state As Scheduler.StateObject, ByVal Data As String) As String
            Try
                Dim label As String = ""
                Dim dv As String = ""
                Dim value As String = ""
                Dim action As String = ""
                Dim stringval As String = ""
                Dim boolWithValue As Boolean
                Dim boolWithString As Boolean
                Dim boolwaitfordevicechange As Boolean
                Dim groupname As String = ""
                Dim eventname As String = ""
                Dim ccindex As String = ""
                Dim id As String = ""
                Dim phrase As String = ""
                Dim host As String = ""
                Dim source As String = ""
                Dim user As String = ""
                Dim pass As String = ""
                Dim statusimages As String = ""

                If Not Global_Vars.gAllowJSONRequests Then
                    Return "{ ""Response"":""Error, json disabled in HomeSeer"" }"
                End If

                If (Global_Vars2.gDebug And DEBUG_JSON) = DEBUG_JSON Then WriteMon("DEBUG JSON", "Post Data: " & Regex.Replace(If(Data, ""), "(""pass""\s*:\s*"")[^""]*", "$1***", RegexOptions.IgnoreCase))

                If state.Link.ToLower.StartsWith("/json/plugins") Then
                    Return clsJSONV2.HandleV2Post(state, Data)
                End If

                If Not Data.Trim.StartsWith("{") And Not Data.Contains("{") Then
                    Return "{ ""Response"":""Error, data is not in json format"" }"
                End If
                If Not Data.Trim.StartsWith("{") Then
                    ' trim leading garbage
                    Data = Data.Substring(Data.IndexOf("{"))
                End If

                Dim oSerializer As New JavaScriptSerializer()
                Dim obj = oSerializer.Deserialize(Of Dictionary(Of String, Object))(Data)

                If obj.ContainsKey("deviceref") Then dv = CStr(obj("deviceref"))
                If obj.ContainsKey("value") Then boolWithValue = True : value = CStr(obj("value"))
                If obj.ContainsKey("action") Then action = CStr(obj("action"))
                If obj.ContainsKey("label") Then label = CStr(obj("label"))
                If obj.ContainsKey("group") Then groupname = CStr(obj("group"))
                If obj.ContainsKey("name") Then eventname = CStr(obj("name"))
                If obj.ContainsKey("phrase") Then phrase = CStr(obj("phrase"))
                If obj.ContainsKey("host") Then host = CStr(obj("host"))
                If obj.ContainsKey("string") Then boolWithString = True : stringval = CStr(obj("string"))
                If obj.ContainsKey("ccindex") Then ccindex = CStr(obj("ccindex"))
                If obj.ContainsKey("id") Then id = CStr(obj("id"))
                If obj.ContainsKey("source") Then source = CStr(obj("source"))
                If obj.ContainsKey("user") Then user = CStr(obj("user"))
                If obj.ContainsKey("pass") Then pass = CStr(obj("pass"))

                If obj.ContainsKey("waitfordevicechange") Then
                    Try
                        boolwaitfordevicechange = Convert.ToBoolean(obj("waitfordevicechange"))
                    Catch ex As Exception

                    End Try
                End If

                If obj.ContainsKey("statusimages") Then statusimages = CStr(obj("statusimages"))

                If user = "" Then
                    GetUserPassFromHeader(state, user, pass)
                    If user = "" Then
                        user = state.UserName
                    End If
                End If

                If user <> "" AndAlso Not CheckUserExists(user, pass) Then
                    Return "{ ""Response"":""Error, invalid credentials"" }"
                End If

                Select Case action.ToLower
                    Case "configurecamera" 'creates a new custom ptz camera on the touch server
                        If Not Scheduler.Global_Utils.CheckUserAccess(Scheduler.Global_Vars2.USER_ADMIN, state.UserName) Then
                            Return "{ ""Response"":""Error, user does not have access"" }"
                        Else
                            Return clsJSON.JSONPostconfigurecamera(obj, user, pass)
                        End If
                    Case "getdeviceschanged"
                        Return clsJSON.JSONGetDevicesChanged(CStr(obj("devicechangeid")), user)
                    Case "controlbyvalue"
                        If dv <> "" And value <> "" Then
                            Return clsJSON.JSONDeviceControlByValue(dv, value, source, user, pass, boolwaitfordevicechange)
                        End If
                    Case "controlbylabel"
                        If dv <> "" And label <> "" Then
                            Return clsJSON.JSONDeviceControlByLabel(dv, label, source, user, pass, boolwaitfordevicechange)
                        End If
                    Case "controlbyindex"
                        If dv <> "" And ccindex <> "" Then
                            Return clsJSON.JSONDeviceControlByCCIndex(dv, stringval, value, ccindex, source, user, pass, boolwaitfordevicechange)
                        End If
                    Case "runevent"
                        Return clsJSON.JSONRunEvent(groupname, eventname, id, source, user)
                    Case "speak"
                        Return clsJSON.JSONSpeak(phrase, host, source)
                    Case "getimages"
                        Return clsJSON.JSONGetImages(statusimages)
                    Case "setdevicestatus"
                        Return clsJSON.JSONSetDeviceStatus(dv, value, stringval, source, user, pass, boolWithValue, boolWithString)
                    Case Else
                        Return "{ ""Response"":""Error, invalid action"" }"
                End Select
            Catch ex As Exception
                Console.WriteLine("Error in JSON post: " & ex.Message)
            End Try
            Return "{ ""Response"":""Error, invalid post data"" }"
        End Function

        Class CameraList
            Public Name As String = "HomeSeer Cameras"
            Public Version As String = "1.0"
            Public Cameras As New ArrayList
        End Class

        Class CameraDescripion
            Public Name As String = ""
            Public ID As String = ""
            Public SnapShot As String = ""
            Public SupportsPanTilt As Boolean = True
            Public MyHSCam As Boolean
        End Class

        Class BackupData
            Public operation As String = ""
            Public filename As String = ""
            Public bytes_left As Integer 'always 0 for now
            Public data As String = ""
        End Class

    End Class
End Namespace
