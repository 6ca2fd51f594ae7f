' Drives the application's lifetime from start to finish. Init names the calling thread and starts
' StartUp on a new thread. StartUp runs a fixed chain of StartUp_* steps, reporting progress
' through the ProgressBarMax and ProgressBarValue events, and then audits parent and child device
' links. After that the same thread waits for gStartShutdown and calls ShutDownApp. The steps talk
' to each other through module-level globals such as gExePath, gStartingUp, gInShutDown, HSDB and
' gSpeech, so their order matters. Events from the SyvoNiaEvents instance are forwarded to module
' routines, and background threads handle log flushing, update checks, Find registration and the
' MyHS connection.
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Web
Imports System.Globalization
Imports HomeSeer.PluginSdk.Systems
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia.AlvoTra
Imports SyvoNia.Org.Mentalis.Utilities
Imports ZenmeTo.NotificationManager
Imports Newtonsoft.Json

Namespace SyvoNia
Public Class SC_Main

#Region "Global Declarations"

    Const INIT_OK As Short = 0
    Const INIT_ERROR_NO_CONFIG_FILE As Short = 1

    ''' <summary>
    ''' When True, StartSentry returns at once and the watchdog executable is never launched.
    ''' </summary>
    Public RunningAsService As Boolean = False

    ''' <summary>
    ''' Holds one element and is used only as the SyncLock object in FlushLog. This keeps two
    ''' flushes from taking and clearing gLogTempData at the same moment.
    ''' </summary>
    Private aLockLog() As Object = {"LockLog"}
    ''' <summary>
    ''' Set in Init to the host name that DNS returns for "localhost", in upper case. GetServerHost
    ''' returns it.
    ''' </summary>
    Public gServerHost As String

    Private pi_menus As New ArrayList

    'Used to determine when we have shutdown (in part 2 of shutdown)
    Public gShutDownComplete As Boolean

    ''' <summary>
    ''' StartUp_CheckMoney fills this field and gPassword from clsRegister. They stay Nothing until
    ''' that step has run.
    ''' </summary>
    Public gLicenseID As String
    Public gPassword As String

    ''' <summary>
    ''' Runs StartUp, then the wait-for-shutdown loop and ShutDownApp. It lives for the whole run of
    ''' the application.
    ''' </summary>
    Public StartThread As Thread

    ''' <summary>
    ''' Set once in PreInit to the local time at which initialization began.
    ''' </summary>
    Public Shared AppStartDateTime As DateTime
#End Region

#Region "Classes"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to its events. Each handler only
    ''' forwards the raised arguments to the module routine of the same base name.
    ''' </summary>
    Private WithEvents ClsSyvoNiaEvents As New Scheduler.SyvoNiaEvents
    ''' <summary>
    ''' Started by StartUp_StartSADThread only when the SADProc setting is not yet True.
    ''' </summary>
    Dim SAD_Thread As Thread
#End Region

#Region "Delegates"
    ''' <summary>
    ''' These signatures match the events of the SyvoNiaEvents instance that this class handles.
    ''' Nothing in this class creates or invokes these delegates.
    ''' </summary>
    Public Delegate Sub ControlDeviceRaise(ByVal inCC As Object, ByVal LogIt As Boolean, ByVal From As String)
    Public Delegate Sub DoDBConfigItemRaise(ByVal DoWhat As DBDoWhat, ByVal SaveThis As Object, ByVal ref As Integer)
    Public Delegate Sub QueueDeviceSaveRaise(ByVal whatToDo As DBDoWhat, ByRef device As DeviceClass)
    Public Delegate Sub RemoveDeviceFromHomeSeerRaise(ByRef dv As DeviceClass)
    Public Delegate Sub SetConfigChangeEventRaise(ByVal cond_type As EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As EConfigChangeAction, ByVal WhatChanged As String)
    Public Delegate Sub SetDevValueRaise(ByVal Ref As Integer, ByVal Value As Double, ByVal trigger_event As Boolean)
    Public Delegate Sub SetSetupChangeEventRaise(ByVal section As String, ByVal key As String, ByVal value As String)
    Public Delegate Sub UnregisterPluginLinksRaise(ByVal PluginName As String, ByVal InstanceName As String)
    Public Delegate Sub WriteMonRaise(ByVal mtype As String, ByVal msg As String, ByVal color As String, ByVal Pri As Integer, ByVal sFrom As String, ByVal ErrorCode As Integer, ByVal DoSetEvent As Boolean)
#End Region

#Region "Core Event Handlers"

    Private Sub SetConfigChangeEvent_Event(ByVal cond_type As EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As EConfigChangeAction, ByVal WhatChanged As String) Handles ClsSyvoNiaEvents.SetConfigChangeEventRaise
        SetConfigChangeEvent(cond_type, id, dev_or_ev_ref, DAC, WhatChanged)
    End Sub

    ''' <summary>
    ''' Any save or delete of an event or event group first marks the devices-in-events cache as
    ''' stale, so the next lookup rebuilds it. The flag is set before DoDBConfigItem runs, so it is
    ''' set even if the save then fails. Every exception is swallowed here, so the raiser never sees
    ''' a failed save.
    ''' </summary>
    Private Sub DoDBConfigItem_Event(ByVal DoWhat As DBDoWhat, ByVal SaveThis As Object, ByVal ref As Integer) Handles ClsSyvoNiaEvents.DoDBConfigItemRaise
        Try
            Select Case DoWhat
                Case DBDoWhat.EventSingle, DBDoWhat.EventDelete, DBDoWhat.EventGroupSingle, DBDoWhat.EventGroupDelete
                    Global_UtilsVALBEDEX.functions.DeviceInEventsCacheNeedsRebuild = True
            End Select
            DoDBConfigItem(DoWhat, SaveThis, ref)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SetSetupChangeEvent_Event(ByVal section As String, ByVal key As String, ByVal value As String) Handles ClsSyvoNiaEvents.SetSetupChangeEventRaise
        SetSetupChangeEvent(section, key, value)
    End Sub

    Private Sub ControlDevice_Event(ByVal inCC As Object, ByVal LogIt As Boolean, ByVal From As String) Handles ClsSyvoNiaEvents.ControlDeviceRaise
        ControlDevice(inCC, LogIt, From)
    End Sub

    Public Sub SetDevValue_Event(ByVal Ref As Integer, ByVal Value As Double, ByVal trigger_event As Boolean) Handles ClsSyvoNiaEvents.SetDevValueRaise
        SetDevValue(Ref, Value, trigger_event)
    End Sub

    Public Sub RemoveDeviceFromHomeSeer_Event(ByRef dv As DeviceClass) Handles ClsSyvoNiaEvents.RemoveDeviceFromHomeSeerRaise
        RemoveDeviceFromHomeSeer(dv)
    End Sub

    ''' <summary>
    ''' Goes straight to the HSDB queue. A call made before StartUp_Database has created HSDB would
    ''' throw to the raiser.
    ''' </summary>
    Public Sub QueueDeviceSave_Event(ByVal whatToDo As DBDoWhat, ByRef device As DeviceClass) Handles ClsSyvoNiaEvents.QueueDeviceSaveRaise
        HSDB.QueueDeviceSave(whatToDo, device)
    End Sub

    ''' <summary>
    ''' Removes everything a plugin instance registered: web links, the config link, help links,
    ''' pages, the proxy speak registration, and then its callbacks. There is no Try, so an
    ''' exception in any step skips the steps after it and reaches the raiser.
    ''' </summary>
    Public Sub UnregisterPluginLinks_Event(ByVal PluginName As String, ByVal InstanceName As String) Handles ClsSyvoNiaEvents.UnregisterPluginLinksRaise
        gWebServer.UnRegisterLinks(PluginName, InstanceName)
        gWebServer.UnRegisterConfigLink(PluginName, InstanceName)
        gWebServer.UnRegisterHelpLinks(PluginName, InstanceName)
        hsapplication.UnregisterPages(PluginName, InstanceName)
        gHSPI.UnRegisterProxySpeakPlug(PluginName, InstanceName)
        RemoveCallbacks(PluginName, 0)
    End Sub

    Public Sub WriteMon_Event(ByVal mtype As String, ByVal msg As String, ByVal color As String, ByVal Pri As Integer, ByVal sFrom As String, ByVal ErrorCode As Integer, ByVal DoSetEvent As Boolean) Handles ClsSyvoNiaEvents.WriteMonRaise
        ' The two trailing arguments of WriteMon are always passed as zero on this path.
        WriteMon(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent, 0, 0)
    End Sub

    ''' <summary>
    ''' Errors from stopping the HTTP server are dropped, so a caller that is shutting down can
    ''' carry on.
    ''' </summary>
    Public Sub StopWebServer()
        Try
            gWebServer.StopHTTPServer()
        Catch ex As Exception
        End Try
    End Sub

    Public Property MemLogSize() As Integer
        Get
            ' The getter is fixed at 100000, the same capacity StartUp_StartLogging passes to
            ' clsLogging.
            Return 100000
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Property LogOrderTop() As Boolean
        Get
            Return gLogOrderBottom
        End Get
        Set(ByVal value As Boolean)
            gLogOrderBottom = value
        End Set
    End Property

    Public ReadOnly Property HSUseIEBrowser() As Boolean
        Get
            Return gUseIEBrowser
        End Get
    End Property

    Public ReadOnly Property HSLaunchWebStartup() As Boolean
        Get
            Return gLaunchWebStartup
        End Get
    End Property

#End Region

#Region "Class Interface"

    ''' <summary>
    ''' The hosting UI handles these events. This class only raises them, mostly from wrapper subs
    ''' that take no other action.
    ''' </summary>
    Public Event HSClearLog()
    Public Event HSConfigChanged()
    Public Event LogEntry(ByVal entry As String)
    Public Event HSAddMenu(ByVal piname As String, ByVal menu_name As String)
    Public Event HSAddMenuEx(ByVal piname As String, ByVal menu_name As String, ByVal disp_string As String)
    Public Event HSRemoveMenu(ByVal piname As String)
    Public Event SwitchTab(ByVal tab As Short)
    Public Event ConfigFileChanged()
    Public Event ForceFront(ByVal hwnd As Integer)
    Public Event StartShutdown()
    Public Event TestConnection()
    ''' <summary>
    ''' The TestConnection handler writes this during RaiseEvent. TestAdminConnection clears it
    ''' before raising and reads it afterwards.
    ''' </summary>
    Public TestConnectionResponse As String
    Public Event HSMsgBox(ByVal mess As String)
    Public Event StartUpComplete()
    ''' <summary>
    ''' The HSMsgBox handler writes this. DisplayHSMsgBox reads it through gPISC_Ref, which StartUp
    ''' sets to this instance.
    ''' </summary>
    Public HSMsgBoxResult As Integer

    ' bar progress interface
    Public Event ProgressBarMax(ByVal value As Integer)
    Public Event ProgressBarValue(ByVal value As Integer)

    ''' <summary>
    ''' Only raises the event. The shutdown itself starts when the host calls ShutDown, which sets
    ''' gStartShutdown.
    ''' </summary>
    Public Sub SignalShutdown()
        RaiseEvent StartShutdown()
    End Sub

    Public Sub ForceFrontFunc(ByVal hwnd As Integer)
        RaiseEvent ForceFront(hwnd)
    End Sub

    ''' <summary>
    ''' Calls FlushLog every 100 ms. The thread returns as soon as shutdown begins or gStartingUp
    ''' becomes False, which StartUp_SignalComplete does, so it only covers the startup phase. Any
    ''' exception is ignored and polling goes on.
    ''' </summary>
    Private Sub LogThread()
        While (True)
            Try
                If (gInShutDown) Or gStartingUp = False Then
                    Exit Sub
                End If
                Thread.Sleep(100)
                Call FlushLog()
            Catch ex As Exception

            End Try

        End While

    End Sub

    ''' <summary>
    ''' Under the aLockLog lock, takes the whole pending text in gLogTempData and empties it, so
    ''' each chunk is handed out at most once. Nothing is taken while file logging is stopped
    ''' (gStopFileLogging is not 0) or before settings have been restored; in that case the text
    ''' stays buffered for a later call.
    ''' </summary>
    Public Sub FlushLog()
        Dim local As String = ""
        SyncLock aLockLog
            Try
                If (gLogTempData <> "" And gStopFileLogging = 0) And gSettingsRestored = True Then
                    local = gLogTempData
                    gLogTempData = ""
                    ' Pumps pending window messages so a hosting UI stays responsive while the
                    ' lock is held.
                    Application.DoEvents()
                    ' LogEntry is raised only during startup. After gStartingUp goes False, the
                    ' buffer is still emptied, but no event is raised.
                    If (gStartingUp = True) Then
                        RaiseEvent LogEntry(local)
                        Application.DoEvents()
                    End If
                End If
            Catch

            End Try

        End SyncLock

    End Sub

    Public Sub ClearLog()
        RaiseEvent HSClearLog()
    End Sub

    Public Sub ConfigChanged()
        RaiseEvent HSConfigChanged()
    End Sub

    ''' <summary>
    ''' RaiseEvent runs the handlers on this thread before it returns. The function therefore
    ''' returns whatever a handler wrote, or "" when no handler is attached or an exception was
    ''' logged.
    ''' </summary>
    Public Function TestAdminConnection() As String
        TestAdminConnection = ""
        Try
            TestConnectionResponse = ""
            RaiseEvent TestConnection()
            TestAdminConnection = TestConnectionResponse
        Catch ex As Exception
            Call WriteMon("Error", "TestAdminConnection error " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The result is read from gPISC_Ref, so this needs StartUp to have set that reference. If an
    ''' exception is logged, the function returns 0, the Integer default.
    ''' </summary>
    Public Function DisplayHSMsgBox(ByVal mess As String) As Integer
        Try
            RaiseEvent HSMsgBox(mess)
            DisplayHSMsgBox = gPISC_Ref.HSMsgBoxResult
        Catch ex As Exception
            Call WriteMon("Error", "DisplayHSMsgBox error " & ex.Message)
        End Try
    End Function

    Public Function GetLog() As String
        ' Returns "" until StartUp_StartLogging has created gLogSystem, and again after
        ' ShutDownApp clears it.
        If Not (gLogSystem Is Nothing) Then
            Return gLogSystem.GetLog(False)
        Else
            GetLog = ""
        End If

    End Function

    Public Sub RE_SwitchTab(ByVal tab As Short)
        ' On Error Resume Next hides any exception thrown by a SwitchTab handler.
        On Error Resume Next
        RaiseEvent SwitchTab(tab)
    End Sub

    Public Sub RE_ConfigFileChanged()
        RaiseEvent ConfigFileChanged()
    End Sub

    Public Sub SC_SelectMenu(ByVal piname As String, ByVal menu_item As String)

    End Sub

    Public Function Initializing() As Boolean
        Return gStartingUp
    End Function

    Public Function ShuttingDown() As Boolean
        Return gInShutDown
    End Function

    ''' <summary>
    ''' Changes every "/" to "\", so "C:/App" becomes "C:\App" and later joins such as gExePath
    ''' &amp; "\Logs" are consistent. Call it before PreInit, because StartUp_StartLogging builds
    ''' the log database path from gExePath.
    ''' </summary>
    Public Sub SetPath(ByVal newpath As String)

        gExePath = newpath
        gExePath = gExePath.Replace("/", "\")

    End Sub
    Public Sub SetEXEVersion(ByVal version As String)
        Scheduler.Global_Vars.EXEVersion = version
    End Sub
    Public Sub SetLogToConsole(ByVal bValue As Boolean)
        Global_Vars.LogToConsole = bValue
    End Sub

    Public Function ServerPort() As Integer
        ServerPort = gWebSvrPort
    End Function

    Public Function ServerIPBind() As String
        If gServerAddressBind = "(No Binding)" Or gServerAddressBind = "" Then
            Return "0.0.0.0"
        End If

        Return gServerAddressBind
    End Function

    Public Function IPHost() As String
        IPHost = gHostIP
    End Function

    ''' <summary>
    ''' Returns right after starting the startup thread, so the caller must poll Initializing or
    ''' IsLoading, or handle StartUpComplete, to know when startup is done. The thread name built
    ''' from ThreadDate marks it as the startup thread.
    ''' </summary>
    Public Function Init() As String

        Thread.CurrentThread.Name = "Main"

        Dim h As System.Net.IPHostEntry = Dns.GetHostEntry("localhost")
        gServerHost = h.HostName.ToUpper

        StartThread = New Thread(AddressOf StartUp)
        StartThread.Name = "(System)_" & ThreadDate() & "_Startup"
        StartThread.Start()

    End Function


    Public Function IsLoading() As Boolean
        Return gStartingUp
    End Function

    ''' <summary>
    ''' Scans the install folder tree through SAD_RD. Exceptions are dropped because this thread has
    ''' no caller to report to.
    ''' </summary>
    Private Sub SAD_Proc()
        Try
            SAD_RD(gExePath)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Walks SourceDir and every subfolder, recursively. It deletes each file whose trimmed,
    ''' lower-cased name is "hssdecoder.exe". Matches are first queued during the listing and
    ''' deleted afterwards. The recursion into subfolders runs before this level's deletes, so the
    ''' deepest folders are cleaned first. If listing a folder throws, the rest of that listing is
    ''' skipped, but anything already queued is still deleted.
    ''' </summary>
    Private Sub SAD_RD(ByVal SourceDir As String)
        Dim dir As DirectoryInfo = New DirectoryInfo(SourceDir)
        Dim f As FileSystemInfo
        Dim subdir As DirectoryInfo
        Dim dq As New Queue

        Try
            For Each f In dir.GetFileSystemInfos
                If f.Name.ToLower.Trim = "hssdecoder.exe" Then
                    dq.Enqueue(f.FullName)
                End If
                Application.DoEvents()
            Next

            For Each subdir In dir.GetDirectories("*")
                SAD_RD(subdir.FullName)
                Application.DoEvents()
            Next

        Catch
        End Try

        Try
            Dim s As String = ""
            If dq.Count > 0 Then

                While dq.Count > 0

                    s = dq.Dequeue.ToString

                    Try
                        ' Resets the file's attributes to Normal first, so a read-only file is not
                        ' refused by File.Delete.
                        File.SetAttributes(s, FileAttributes.Normal)
                    Catch
                    End Try
                    Application.DoEvents()


                    Try
                        ' The delete is tried twice, with a message pump in between. Failures are
                        ' ignored, so a file that cannot be removed is simply left in place.
                        File.Delete(s)
                    Catch
                    End Try

                    Application.DoEvents()

                    Try
                        File.Delete(s)
                    Catch
                    End Try

                End While
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Must run once, before StartUp. It records the start time and raises gStartingUp, which
    ''' LogThread needs: the log thread started inside StartUp_StartLogging would exit at once if
    ''' the flag were still False. CRYPTO_PW is replaced by its own DecodeHex result, so a second
    ''' call would decode the stored value again.
    ''' </summary>
    Sub PreInit()

        AppStartDateTime = Now

        gStartingUp = True

        CRYPTO_PW = DecodeHex(CRYPTO_PW, en_US)

        HE2 = New HSCompWebTable ' *** HS3***


        StartUp_StartLogging()

    End Sub


    Public Property NeedToDisplayRegistrationPage() As Boolean
        Get
        End Get
        Set(ByVal value As Boolean)
            gDisplayRegistrationPage = True
        End Set
    End Property

    ''' <summary>
    ''' Runs on the background thread started at the end of StartUp. It does nothing when update
    ''' checks are off. Otherwise it sleeps gUpdateCheckDelayMinutes minutes (for example, 5 gives
    ''' 300,000 ms) and stops if shutdown began during the wait. The message filled by
    ''' CheckUpdateAvailable is not used here. Then notifications are refreshed and plugin updates
    ''' are checked, and any exception is swallowed.
    ''' </summary>
    Private Sub CheckForAvailableUpdates()
        Try
            If gCheckForUpdates = False Then Exit Sub
            Thread.Sleep(1000 * (60 * gUpdateCheckDelayMinutes))
            If gInShutDown = True Then Exit Sub

            Dim sMessage As String = ""
            Global_Utils.CheckUpdateAvailable(sMessage)
            gNotificationManager.RefreshNotifications(True)

            UpdaterV2.CheckForPluginUpdates()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs only if the updater executable exists in gExePath. It first runs the updater with
    ''' "/justcheck" and waits for it to exit. Exit code 0 starts the updater again with no
    ''' arguments, without waiting. Every failure is ignored.
    ''' </summary>
    Private Sub CheckForUpdates()
        Dim hsupdater As Process
        hsupdater = New Process
        Try
            If File.Exists(gExePath & "\HS4Updater.exe") Then
                hsupdater.StartInfo.Arguments = "/justcheck"
                hsupdater.StartInfo.FileName = "HS4Updater.exe"
                hsupdater.StartInfo.UseShellExecute = False
                hsupdater.Start()
                hsupdater.WaitForExit()
                If hsupdater.ExitCode = 0 Then
                    hsupdater.StartInfo.Arguments = ""
                    hsupdater.StartInfo.FileName = "HS4Updater.exe"
                    hsupdater.StartInfo.UseShellExecute = False
                    hsupdater.Start()

                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Refuses to start if the assembly file version differs from EXEVersion, as set by
    ''' SetEXEVersion. The progress maximum is 27, and there are exactly 27 ProgressBarValue raises
    ''' below, so PBCount runs from 1 to 27. All the main steps share one Try. A step that throws
    ''' skips every later step, logs the error and raises StartShutdown. The device audit and the
    ''' wait loop still run after that.
    ''' </summary>
    Sub StartUp()
        Dim PBCount As Integer = 1
        Dim s As String

        If GetAssemblyFileVersion() <> EXEVersion Then
            WriteStartupLog("Installation problem, Scheduler.dll is the incorrect file, try a re-install")
            Exit Sub
        End If

        gStartupLog = True

        RaiseEvent ProgressBarMax(27)

        Try
            'Settings File Init.
            Dim SFINI As String = FixPath(gExePath & "\Config\settings.ini")
            ' On the first run, seeds settings.ini with a [Settings] section and
            ' gFirstTimeStartup=True. Nothing is written if the file already exists.
            If Not File.Exists(SFINI) Then
                File.AppendAllText(SFINI, "[Settings]" & vbCrLf)
                File.AppendAllText(SFINI, "gFirstTimeStartup=True" & vbCrLf)

            End If

        Catch ex As Exception

        End Try

        ' StartUp_CheckRestore later points this object at the same path again, after it may have
        ' copied a restored Config folder over the live one.
        gSettingsINI = New CiniFile
        gSettingsINI.INIFile = gExePath & "\Config\settings.ini"

        Try
            ' The default is "True". If the stored text cannot be converted, the exception is
            ' swallowed and gCheckForUpdates keeps its previous value.
            gCheckForUpdates = Convert.ToBoolean(GetConfigSetting("HomeSeer", "Settings", "gCheckForUpdates", "True"))
        Catch ex As Exception


        End Try
        If gCheckForUpdates Then
            Dim checkUpdates As Thread
            ' This thread is not marked as a background thread, unlike the update-availability
            ' thread started at the end of StartUp.
            checkUpdates = New Thread(AddressOf Me.CheckForUpdates)
            checkUpdates.Start()
        End If
        If gInHomeSeer Is Nothing Then
            gInHomeSeer = New List(Of String)
        End If
        ' Adds a marker entry to the shared list. ShutDownApp later sets the list to Nothing.
        gInHomeSeer.Add("It's Alive!")

        s = ""
        Try
            ' A thread's name can be set only once. Init already names this thread "..._Startup",
            ' so both checks are normally skipped. The nested Try blocks keep any failure here
            ' from stopping startup.
            Try
                If Thread.CurrentThread.Name Is Nothing Then
                    Try
                        Thread.CurrentThread.Name = "(System)_" & ThreadDate() & "_HomeSeer Main"
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
            Try
                ' Name.Trim would throw if Name were Nothing. The surrounding Catch absorbs that
                ' case.
                If Thread.CurrentThread.Name.Trim = "" Then
                    Try
                        Thread.CurrentThread.Name = "(System)_" & ThreadDate() & "_HomeSeer Main"
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try


        RaiseEvent ProgressBarValue(PBCount)
        PBCount = PBCount + 1

        Try

            StartUp_StartResourceManager() '*** SDK *** - Moved to start to allow the rest of the services to properly log in the specified language

            StartUp_CreateDirectories()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            ' Runs before StartUp_GetSettings, so a restored settings.ini is the one that gets
            ' loaded.
            StartUp_CheckRestore()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            StartUp_GetSettings()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            StartUp_VersionMessage(s)

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            ' Set here, before the later steps, so that DisplayHSMsgBox can reach this instance
            ' through gPISC_Ref.
            gPISC_Ref = Me ' *** HS3***


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            ' Runs before StartUp_Plugins starts new plugin processes.
            KillPluginProcesses()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            StartUp_StartSADThread()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            ' Creates the objects that later steps use without null checks, such as gWebServer,
            ' hsiface, gHSPI and gPOPMail. If this step fails partway, later steps can throw and
            ' end the main Try.
            StartUp_CreateClasses_1()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            StartUp_CreateClasses_2()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            ' gSpeech is created only in StartUp_SpeakerClass, the next step. The VRChanged call
            ' inside StartUp_Database runs only if gSpeech was already set by the time this step
            ' runs.
            StartUp_Database()

            WriteMon("Startup", "HomeSeer version is: " & EXEVersion)
            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            StartUp_SpeakerClass()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            Trigger.InitScripting()


            gProgStartTime = DateTime.Now

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            ' The Boolean result is not used here. Registration status only changes log messages
            ' and whether the startup script runs.
            StartUp_CheckMoney()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            ' Blocks until the web server reports a status other than not-started.
            StartUp_WebServer()


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            StartUp_TimeCheck()


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            StartUp_Automation()


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            StartUp_SpeechRemoting()


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            StartUp_StartEnergy()


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            StartUp_StartHistory()


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            StartUp_Misc()


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            ' The notification manager is built on hsiface, which StartUp_CreateClasses_1 creates.
            ' Each new notification is turned into a trigger evaluation by NotificationHandler.
            StartUp_Plugins()


            HST_Server = New HSPI_HSTOUCH.HSTServer

            gNotificationManager = New Global.ZenmeTo.NotificationManager.NotificationManager(hsiface)
            AddHandler gNotificationManager.NewNotification, AddressOf NotificationHandler

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            ' Clears gStartingUp, which also ends LogThread, and releases anything waiting on
            ' gWaitAppStartingComplete. Power-fail recovery, the start script and the scheduler
            ' all run after that point.
            StartUp_SignalComplete()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            ' This can sleep for up to 600 seconds, which delays the start script and the event
            ' scheduler by the same amount.
            StartUp_PowerFailRecovery()

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1


            StartUp_RunStartScript()
            WriteMon("Startup", "Starting Event Scheduler...")

            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            ' The scheduler starts only after the startup script has been launched. The
            ' devices-in-events cache is initialized right after it.
            Trigger.InitScheduler()

            Global_UtilsVALBEDEX.functions.DevicesInEventsCacheInit()


            RaiseEvent ProgressBarValue(PBCount)
            PBCount = PBCount + 1

            StartSentry()
            StartUp_MYHS()
            StartASCII()

            Dim checkAvailableUpdates As Thread
            checkAvailableUpdates = New Thread(AddressOf Me.CheckForAvailableUpdates)
            ' Marked as a background thread, so its long sleep does not keep the process alive.
            checkAvailableUpdates.IsBackground = True
            checkAvailableUpdates.Start()


        Catch ex As Exception

            WriteMon("Error", "Unable to load, most likely the application is not installed properly: " & ex.Message)
            WriteStartupLog("Exception starting application: " & ex.Message & ex.StackTrace)
            RaiseEvent StartShutdown()

        End Try

        ' Audits every device's parent and child links and logs each problem found. For a
        ' Parent_Root device, each associated ref must be greater than 0, must exist, must be
        ' marked Child, and must list exactly this parent. A Child device must name one parent
        ' that exists and that lists it back. Two cases are repaired, not just reported: a missing
        ' parent is recreated, and a child the parent does not list is added to it. NumBadDevices
        ' feeds the summary line at the end.
        Try
            Dim NumBadDevices As Integer
            WriteMon("Info", "Checking device parent child relationships...")

            Dim deviceEnumerator As clsDeviceEnumeration = DV_Request(DeviceList_Request.Devices, "")

            Do While deviceEnumerator.Finished = False
                Dim thisDev As DeviceClass = deviceEnumerator.GetNext

                If (Not (thisDev Is Nothing)) Then
                    If (thisDev.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root) Then
                        If thisDev.HSAssociatedDevices.Count > 0 Then
                            'device marked as parent, and has associated devices
                            Dim ch_array() As Integer = thisDev.HSAssociatedDevices

                            ' Example: parent 5 has children {12, 0}. Ref 0 takes the "device ref
                            ' of 0" branch. Ref 12 is then checked for existence, Child marking,
                            ' and a single back reference equal to 5.
                            For Each tRef As Integer In ch_array
                                If tRef > 0 Then
                                    'check the child exists
                                    Dim tDevice As DeviceClass = GetDeviceByRef(tRef)
                                    If tDevice IsNot Nothing Then
                                        If tDevice.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child Then
                                            'child device, check it's reference to parent
                                            If tDevice.HSAssociatedDevices Is Nothing Then
                                                'missing parent reference in child
                                                WriteMon("Warning", "Issue checking parent device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                                                WriteMon("Warning", "Device (" & tDevice.HSRef.ToString & ") " & DeviceName(tDevice.HSRef) & " is marked as a child, but does not have a reference to its parent")
                                                NumBadDevices = NumBadDevices + 1
                                            ElseIf tDevice.HSAssociatedDevices.Count = 1 Then
                                                'check it references the right device
                                                If tDevice.HSAssociatedDevices.ElementAt(0) <> thisDev.HSRef Then
                                                    'child device references incorrect parent
                                                    WriteMon("Warning", "Issue checking parent device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                                                    WriteMon("Warning", "Device (" & tDevice.HSRef.ToString & ") " & DeviceName(tDevice.HSRef) & " is marked as child, but references the wrong parent: " & tDevice.HSAssociatedDevices.ElementAt(0).ToString)
                                                    NumBadDevices = NumBadDevices + 1
                                                End If
                                            Else
                                                'child device references too many parents
                                                WriteMon("Warning", "Issue checking parent device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                                                WriteMon("Warning", "Device (" & tDevice.HSRef.ToString & ") " & DeviceName(tDevice.HSRef) & " is marked as child, but does not reference any parent")
                                                NumBadDevices = NumBadDevices + 1
                                            End If

                                        Else
                                            'child is missing child relationship
                                            If tDevice.HSRelationshipRaw <> HomeSeerAPI.Enums.eRelationship.Child Then
                                                WriteMon("Warning", "Issue checking parent device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                                                WriteMon("Warning", "Device (" & tDevice.HSRef.ToString & ") " & DeviceName(tDevice.HSRef) & " is not marked as child, but parent device " & thisDev.HSRef.ToString & " includes it as a child")
                                                NumBadDevices = NumBadDevices + 1
                                            End If

                                        End If
                                    Else
                                        'child device is missing
                                        WriteMon("Warning", "Issue checking parent device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                                        WriteMon("Warning", "Device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef) & " references a child device with a device ref of " & tRef.ToString & " but the device does not exist")
                                        NumBadDevices = NumBadDevices + 1
                                    End If

                                Else
                                    'child device references an invalid device ref
                                    WriteMon("Warning", "Issue checking parent device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                                    WriteMon("Warning", "Device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef) & " references a child device with a device ref of 0")
                                    NumBadDevices = NumBadDevices + 1
                                End If
                            Next
                        End If
                    ElseIf (thisDev.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child) Then
                        'device marked as child...
                        If thisDev.HSAssociatedDevices.Count = 1 Then
                            'device marked as child, and has an associated device
                            'check device reference exists, and reference is correct
                            Dim pDevice As DeviceClass = GetDeviceByRef(thisDev.HSAssociatedDevices.ElementAt(0))
                            If pDevice Is Nothing Then
                                'parent device does not exist!
                                NumBadDevices = NumBadDevices + 1
                                WriteMon("Warning", "Issue checking child device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                                WriteMon("Warning", "Device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef) & " references a parent, but the parent does not exist, missing parent ref: " & thisDev.HSAssociatedDevices.ElementAt(0).ToString)
                                'The folowing code will attempt to recreate a missing parent and attach any orphaned children.
                                Try
                                    WriteMon(ELogType.Warning, "HomeSeer", "Recreating missing device and attaching orphaned features. New device is named 'Recreated Missing Device'")
                                    Dim newparent As New DeviceClass()
                                    newparent.HSName = "Recreated Missing Device"
                                    newparent.HSLocation = "Unknown"
                                    newparent.HSLocation2 = "Unknown"
                                    newparent.HSRef = thisDev.HSAssociatedDevices.ElementAt(0)
                                    newparent.HSAssociatedDevice_Add(thisDev.HSRef)
                                    newparent.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root
                                    newparent.HSUserNote = "The missing parent device was recreated due to it being missing. Lost features were reattached."
                                    DV_Request(DeviceList_Request.NewDevice, newparent)
                                    SaveDevice(newparent)
                                Catch ex As Exception

                                End Try

                            ElseIf Not pDevice.HSAssociatedDevices.Contains(thisDev.HSRef) Then
                                'parent and child to not reference each other
                                NumBadDevices = NumBadDevices + 1
                                WriteMon("Warning", "Issue checking child device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                                WriteMon("Warning", "Device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef) & " references a parent, but the parent does not reference this child")
                                Try
                                    ' The child is added to the parent's associated list in memory
                                    ' only. This branch makes no SaveDevice call.
                                    pDevice.HSAssociatedDevice_Add(thisDev.HSRef)
                                    WriteMon(ELogType.Warning, "HomeSeer", "Child device(" & thisDev.HSRef.ToString & ") has been added back to the parent & (" & pDevice.HSRef.ToString & ")")
                                Catch ex As Exception
                                End Try
                            End If
                        ElseIf thisDev.HSAssociatedDevices.Count = 0 Then
                            'device marked as child, but does not have an associated device
                            WriteMon("Warning", "Issue checking child device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                            WriteMon("Warning", "Device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef) & " does not reference a parent, it should reference one parent")
                        Else
                            'device marked as child, but has more than 1 associated device!
                            WriteMon("Warning", "Issue checking child device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef))
                            WriteMon("Warning", "Device (" & thisDev.HSRef.ToString & ") " & DeviceName(thisDev.HSRef) & " does not reference a parent, or references too many parents")
                        End If
                    End If
                End If
            Loop

            If NumBadDevices > 0 Then
                WriteMon("Info", "Found " & NumBadDevices.ToString & " issue(s) with devices")
            Else
                WriteMon("Info", "No device issues found")
            End If

        Catch ex As Exception
            WriteMon("Info", "Error checking devices: " & ex.Message)
        End Try

        WriteMon("Startup", "Start up complete.")
        RaiseEvent StartUpComplete()

        ' Polls every 100 ms until ShutDown sets gStartShutdown, then runs ShutDownApp on this
        ' thread. If ShutDownApp throws, the error is logged and Continue Do restarts the loop.
        ' The inner loop exits at once because the flag is still set, so ShutDownApp is called
        ' again. That repeat runs the shutdown script and returns at the gInShutDown check if the
        ' first attempt got past it.
        Do
            Try
                Do
                    Application.DoEvents()
                    Thread.Sleep(100)
                Loop While (Not gStartShutdown)
                ShutDownApp()

            Catch ex As Exception
                WriteMon("Error", "In main thread: " & ex.Message)
                Continue Do
            End Try
            Exit Do
        Loop

    End Sub

    ''' <summary>
    ''' Each new notification queues a notification trigger evaluation, carrying the notification's
    ''' category and the current time. If the sender cannot be cast to NotificationLocal, the
    ''' exception is swallowed and nothing is queued.
    ''' </summary>
    Private Shared Sub NotificationHandler(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim notification = CType(sender, NotificationLocal)

            TriggerEvalEnqueue(New Scheduler.Classes.clsEventTriggerEval_NOTIFICATION() With {.NotificationType = notification.Category, .TimeVal = DateTime.Now}, False)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The current ASCII listener. StartASCII replaces it, and it stays Nothing while the port is
    ''' disabled.
    ''' </summary>
    Friend alink As ASCIIControl

    ''' <summary>
    ''' Shuts down any existing listener first, so this can also be called to restart it. A new
    ''' listener is created only when gEnableASCIIPort is set. When the port is disabled, the old
    ''' listener is shut down but alink still holds it.
    ''' </summary>
    Sub StartASCII()

        Try

            If Not (alink Is Nothing) Then
                Try
                    Call alink.Shutdown()
                Catch ex As Exception

                End Try
            End If

            If gEnableASCIIPort Then

                alink = New ASCIIControl

                Call alink.Init()
            End If
        Catch ex As Exception
            Call WriteMon("Error", "Starting ASCII listener: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Passed to SaveItemThreadInit when the configuration loads, and to StopSaveItemThread in
    ''' ShutDownApp.
    ''' </summary>
    Private DBThread As Thread

    ''' <summary>
    ''' Runs only when a RestoreConfig folder exists. Each subfolder that is present is copied over
    ''' its live location: Config, Data, scripts and Media go to folders of the same name, while the
    ''' two Dashboards folders go under html. Each copy has its own Try, so one failure does not
    ''' block the others. The whole RestoreConfig tree is then deleted, so the restore happens only
    ''' once.
    ''' </summary>
    Private Sub StartUp_CheckRestore()

        If Directory.Exists(FixPath(gExePath & "\RestoreConfig")) = True Then
            'Restore config
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\Config")) Then
                Try

                    Global_Utils.CopyDirectory(FixPath(gExePath & "\RestoreConfig\Config"), FixPath(gExePath & "\Config"), True)
                    ' Points the settings object at the restored settings.ini again, so later
                    ' reads use the copied file.
                    gSettingsINI.INIFile = gExePath & "\Config\settings.ini"
                    WriteMon("Startup", "Config folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Config folder: " & ex.Message)
                End Try
            End If

            'Restore Interfaces/Plugins
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\Data")) Then

                Try

                    Global_Utils.CopyDirectory(FixPath(gExePath & "\RestoreConfig\Data"), FixPath(gExePath & "\Data"), True)
                    WriteMon("Startup", "Data folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Data folder: " & ex.Message)
                End Try
            End If


            'Restore Scripts
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\scripts")) Then
                Try
                    Global_Utils.CopyDirectory(FixPath(gExePath & "\RestoreConfig\scripts"), FixPath(gExePath & "\scripts"), True)
                    WriteMon("Startup", "Scripts folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Scripts folder: " & ex.Message)
                End Try
            End If

            'Restore Media
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\Media")) Then
                Try
                    Global_Utils.CopyDirectory(FixPath(gExePath & "\RestoreConfig\Media"), FixPath(gExePath & "\Media"), True)
                    WriteMon("Startup", "Media folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Media folder: " & ex.Message)
                End Try
            End If


            'Restore Dashboards HTML
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\Dashboards_html")) Then
                Try
                    Global_Utils.CopyDirectory(FixPath(gExePath & "\RestoreConfig\Dashboards_html"), FixPath(gExePath & "\html\Dashboards"), True)
                    WriteMon("Startup", "Dashboards HTML folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Dashboards html folder: " & ex.Message)
                End Try
            End If

            'Restore Dashboards Images
            If Directory.Exists(FixPath(gExePath & "\RestoreConfig\Dashboards_images")) Then
                Try
                    Global_Utils.CopyDirectory(FixPath(gExePath & "\RestoreConfig\Dashboards_images"), FixPath(gExePath & "\html\images\Dashboards"), True)
                    WriteMon("Startup", "Dashboards Images folder has been restored from backup.")
                Catch ex As Exception
                    WriteMon("Error", "During Configuration restore, unable to restore Dashboards images folder: " & ex.Message)
                End Try
            End If


            ' Restore done - delete the RestoreConfig directory
            Try
                Directory.Delete(FixPath(gExePath & "\RestoreConfig"), True)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Logs a banner centred in 80 columns. The left padding is (80 - length) / 2, rounded by
    ''' Convert.ToInt32 to the nearest even value on a tie. A 51-character line gives 14.5, which
    ''' becomes 14 spaces. Any line longer than 78 characters gets 1 space. Local is printed only
    ''' when it is not empty; StartUp passes "".
    ''' </summary>
    Private Sub StartUp_VersionMessage(ByRef Local As String)
        Dim HS4Edition As String = ""
        Dim buffer As Short

        Try
            HS4Edition = RM.GS("HomeSeerVersion") + " " + Scheduler.Global_Vars.EXEVersion + " Edition: " + clsRegister.GetHSEditionString + " " + RM.GS("StartingNow") ' "Starting the automation engine now...."
            Try
                buffer = Convert.ToInt32((80 - Len(HS4Edition)) / 2)
            Catch
                buffer = 1
            End Try

            If (buffer < 1) Then buffer = 1

            WriteMon(RM.GS("startup"), " ")
            WriteMon(RM.GS("startup"), "********************************************************************************")
            WriteMon(RM.GS("startup"), Space(buffer) & HS4Edition)
            WriteMon(RM.GS("startup"), "********************************************************************************")
            WriteMon(RM.GS("startup"), " ")
            ' Logs an error for a runtime major version below 2. It logs a note only for major
            ' version 2 with a minor version above 0. Every other version logs nothing.
            If System.Environment.Version.Major < 2 Then
                WriteMon("Error", "Microsoft .NET Framework version 2.0 is required to run this version of HomeSeer")
                WriteMon("Error", "Microsoft .NET Framework version " & System.Environment.Version.Major.ToString + "." + System.Environment.Version.Minor.ToString + " is installed")
            ElseIf System.Environment.Version.Major = 2 And System.Environment.Version.Minor > 0 Then
                WriteMon("Startup", "Microsoft .NET Framework version " & System.Environment.Version.Major.ToString + "." + System.Environment.Version.Minor.ToString + " is installed")
            End If

            If Not String.IsNullOrEmpty(Local) Then
                WriteMon(RM.GS("startup"), Local)
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' The resource manager uses the current UI culture. If it cannot be created, RM is left unset.
    ''' Later RM.GS calls, such as the banner in StartUp_VersionMessage, then throw inside their own
    ''' Try blocks.
    ''' </summary>
    Private Sub StartUp_StartResourceManager()
        Dim ci As CultureInfo

        ci = CultureInfo.CurrentUICulture

        Try
            RM = New HSResCode(ci)
        Catch ex As Exception
            WriteMon("Startup", "Error starting Resource Manager - messages may not display properly: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens or creates the log database at Logs\HomeSeerLog.hsd, then starts LogThread. If the
    ''' stored version differs from DBVER, or GetDBVersion reports an alter error, the file is moved
    ''' to a backup name and a new database is created. If GetDBVersion throws, the version is
    ''' treated as -1.
    ''' </summary>
    Private Sub StartUp_StartLogging()

        ' create the database if it does not exist
        HSDBLog = New LogDatabase

        Dim sDBFile As String = FixPath(gExePath & "\Logs\HomeSeerLog.hsd")
        Dim sDBVersionFile As String = sDBFile
        Dim s As String = ""

        HSDBLog.SetDB(sDBFile)

        If (Not FileExists(sDBFile)) Then

            ' *** HS3***
            s = HSDBLog.CreateLogDB(sDBFile)
        Else

            Dim ver As Integer
            Dim alter_error As Boolean
            Dim fID As Integer

            Try
                ver = HSDBLog.GetDBVersion(alter_error)
            Catch ex As Exception
                ver = -1
            End Try

            If Not (ver = HSDBLog.DBVER) Or alter_error = True Then
                ' the database version is different or the database is corrupt, i'm going to back it up and 
                ' create a new one in this case, but this is not ideal. Really we should fix the problem by 
                ' editing some table fiddling.

                Try
                    fID = 0
                    ' Adds ".Bak" suffixes while a file with one more suffix exists, at most four
                    ' times. One more ".Bak" is then added and any file with that name is deleted.
                    ' Example: if only "HomeSeerLog.hsd.Bak" exists, the backup becomes
                    ' "HomeSeerLog.hsd.Bak.Bak". If five levels already exist, the five-suffix
                    ' file is overwritten.
                    Do While FileExists(sDBFile & ".Bak")
                        fID = fID + 1
                        If (fID > 4) Then Exit Do
                        sDBFile &= ".Bak"
                    Loop

                    sDBFile &= ".Bak"

                    If FileExists(sDBFile) Then File.Delete(sDBFile)

                    File.Copy(sDBVersionFile, sDBFile)
                    File.Delete(sDBVersionFile)

                    sDBFile = sDBVersionFile
                    ' *** HS3***
                    s = HSDBLog.CreateLogDB(sDBFile)
                    ' gLogSystem is created here, before the warning below is written. Its
                    ' capacity is 100000, the value MemLogSize reports.
                    If (gLogSystem Is Nothing) Then
                        gLogSystem = New clsLogging(100000)
                    End If
                    WriteMon(ELogType.Warning, "HomeSeer", "Note that your log file has been updated to a new version and your old log file has been renamed with a .bak extension.")
                Catch ex As Exception
                    WriteMon("Logging", "Error - exception updating log database: " & ex.Message)
                End Try

            End If
        End If


        If (Not StringIsNullOrEmpty(s)) Then
            WriteMon("Logging", "Result of the attempted creation of a new log database: " & s)
        End If

        If (gLogSystem Is Nothing) Then
            gLogSystem = New clsLogging(100000)
        End If

        'start logging thread
        gLogThread = New Thread(AddressOf LogThread)
        ' The thread name uses a day-month-year timestamp with ten-thousandths of a second, so
        ' each logging thread gets a distinct name.
        gLogThread.Name = "(System)_" & Date.Now.ToString("dd-MMM-yyyy HH:mm:ss.ffff") & "_Logging"
        gLogThread.Start()

    End Sub


    Private Sub StartUp_StartEnergy()
        StartUp_StartEnergy_Real()

    End Sub

    ''' <summary>
    ''' Opens the history database at Data\History\History.hsd, creating the folder and the file if
    ''' needed. Creation counts as successful only when the exact text "History Database Created."
    ''' comes back. An existing file is upgraded only when there is no alter error and 0 &lt;
    ''' version &lt; DBVER; for example, version 3 with DBVER 5 calls AlterHistoryDB(3). If
    ''' GetDBVersion throws (version -1, no alter error), or the version is above DBVER, the file is
    ''' used as it is.
    ''' </summary>
    Private Sub StartUp_StartHistory()
        Dim s As String
        Dim sDBFile As String

        Try
            sDBFile = FixPath(gExePath & "\Data\History\History.hsd")

            If HSDBHistory Is Nothing Then HSDBHistory = New HistoryDatabase()

            If Not Directory.Exists(FixPath(gExePath & "\Data\History")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Data\History"))
            End If

            HSDBHistory.SetDB(sDBFile)


            ' create the database if it does not exist
            If (Not FileExists(sDBFile)) Then
                ' *** HS3***
                s = HSDBHistory.CreateHistoryDB(sDBFile)
                If s = "History Database Created." Then
                    WriteMon("History", "The device history database was successfully created.")
                Else
                    WriteMon("History", "Error, the device history database was not created: " & s, "#FF0000", , "StartUp_StartHistory")
                End If
                ' check the current version and alter as needed
            Else
                Dim ver As Integer
                Dim alter_error As Boolean
                Try
                    ver = HSDBHistory.GetDBVersion(alter_error)
                Catch ex As Exception
                    ver = -1
                End Try


                If (alter_error = False AndAlso ver > 0 AndAlso ver < HSDBHistory.DBVER) Then

                    HSDBHistory.AlterHistoryDB(ver)

                ElseIf (alter_error = True) Then
                    WriteMon("History", "The device history database appears to be invalid - history recording is disabled for this session.", "#FF0000", , "StartUp_StartHistory")
                    ' With HSDBHistory set to Nothing and an early exit, no recorder is created,
                    ' so history stays off until the next start.
                    HSDBHistory = Nothing
                    Exit Sub
                End If
            End If
            If (Not StringIsNullOrEmpty(HSDBHistory.JournalMode)) Then
                WriteMon("History", "The device history database journal mode is: " & HSDBHistory.JournalMode)
            End If

            ' Create the recorder object

            If (gHistoryRecorder Is Nothing) Then gHistoryRecorder = New DeviceHistoryRecorder()
            If (gEnableHistory = True) Then
                WriteMon("History", "Device history recording is enabled.")
            End If
            ' history starts up fine.
        Catch ex As Exception
            WriteMon("History", "Exception starting the device history system: " & ex.Message, "#FF0000", , "StartUp_StartHistory")
        End Try
    End Sub

    ''' <summary>
    ''' Runs five independent steps in order: updater start, Find service thread, optional speaker
    ''' client launch, the 4.2 device flag upgrade, and the event control-value migration. Each
    ''' step's failure is isolated, except the final migration, which has its own Try inside.
    ''' </summary>
    Private Sub StartUp_Misc()
        Try
            WriteMon("Startup", "Updater services starting...")
            UpdaterUtils.InitUpdater()
        Catch ex As Exception
            WriteMon("Error", "Exception starting updater services: " & ex.Message)
        End Try

        Try
            WriteMon("Startup", "Starting Find service...")
            Call StartFindService()
        Catch ex As Exception
            WriteMon("Error", "Exception starting Find service: " & ex.Message)
        End Try

        Dim startTime As Integer = 0
        Try
            If (gStartSpeakerClient = True) Then
                If File.Exists(gExePath & "\Speaker.exe") Then
                    If (Not IsEXERunning("Speaker.exe")) Then
                        WriteMon("Info", "Starting speaker client...")
                        Process.Start(gExePath & "\Speaker.exe")

                        ' wait for remote speech to register
                        Do
                            If IsEXERunning("Speaker.exe") Then Exit Do

                            Application.DoEvents()
                            Thread.Sleep(100)
                            startTime += 100
                        Loop While (gSpeech.REMSpeech.RemoteHostsListCount = 0) And (startTime < 10000)


                        If (Not IsEXERunning("Speaker.exe")) Then WriteMon("Error", "The speaker client failed to start - your software installation may be incorrect.")

                    End If
                Else
                    WriteMon("Warning", "The system is configured to start the speaker client at startup, but the speaker client program is missing from " & gExePath & " and cannot be started.")
                End If
            End If
        Catch ex As Exception
            fDEBUG_SERVER("Exception in StartUp_Misc starting the speaker client: " & ex.Message)
        End Try

        Try
            ' If the stored flag cannot be parsed, the exception skips the upgrade for this run
            ' without logging anything.
            gUpgradedTo42 = CBool(GetConfigSetting("HomeSeer", "Settings", "gUpgradedTo42", "False").Trim)

            If gUpgradedTo42 = False Then
                UpgradeTo42()
            End If
        Catch ex As Exception

        End Try

        EventDeviceActionControlValueMigration()
    End Sub

    ''' <summary>
    ''' For every device flagged HTML_CONTROL_DEVICE, sets NO_EDIT and NO_CONTROL_POPUP, then saves
    ''' the full device set. The done-flag is written even when there is no device copy. An
    ''' exception before SaveConfigSetting leaves the flag False, so the upgrade runs again at the
    ''' next start.
    ''' </summary>
    Private Sub UpgradeTo42()

        Try
            Dim DVEnum As clsDeviceEnumeration = DV_Request(DeviceList_Request.Devices, "")
            If Not DVEnum.LocalCopy Is Nothing Then
                For Each dv As DeviceClass In DVEnum.LocalCopy
                    If Not dv Is Nothing Then
                        If dv.MISC_Check(Nothing, HomeSeerAPI.Enums.dvMISC.HTML_CONTROL_DEVICE) Then
                            dv.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.NO_EDIT)
                            dv.MISC_Set(Nothing, HomeSeerAPI.Enums.dvMISC.NO_CONTROL_POPUP)
                        End If
                    End If
                Next
                DoDBConfigItem(DBDoWhat.DevicesFull, "", 0)
                WriteMon(ELogType.Info, "HomeSeer", "Configuration has been upgraded for version 4.2.X.X")
            End If

            SaveConfigSetting("HomeSeer", "Settings", "gUpgradedTo42", "True")
        Catch ex As Exception

        End Try


    End Sub


    Private Sub StartUp_RunStartScript()
        Try
            ' The startup script is blocked only in the UNREGISTERED_EXPIRED state. The trial and
            ' registered states, and any other state, still run it if the file exists under the
            ' scripts folder.
            If Not clsRegister.GetRegistrationStatus(clsRegister.HS_LIC_FILE) = HomeSeerAPI.Enums.REGISTRATION_MODES.UNREGISTERED_EXPIRED Then
                If gStartupScript <> "" Then
                    If File.Exists(FixPath(gExePath & "\scripts\" & gStartupScript)) Then
                        WriteMon("Startup", "Running the startup script " & gStartupScript)
                        TriggerRunScript(gStartupScript, True, 0, "", False, "Startup", "", -1, "", Nothing, 0, True)
                    Else
                        WriteMon("Warning", "The specified startup script " & gStartupScript & " was not found")
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception trying to execute Startup script: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A disabled event-processing setting only adds a warning. The executive and event threads are
    ''' started either way, each inside its own Try.
    ''' </summary>
    Private Sub StartUp_Automation()

        WriteMon("Startup", "Start automation engine...")

        If Not gEnableEventProcessing Then
            WriteMon("Warning", "Automation is disabled as ""Enable Event Processing"" setting is disabled.")
        End If

        Try
            Call InitExecThread()
        Catch ex As Exception
            WriteMon("Error", "Exception starting the Executive Thread: " & ex.Message)
        End Try

        Try
            Call StartEventThreads()

        Catch ex As Exception
            WriteMon("Error", "Exception starting the Event Monitor Thread: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_SignalComplete()
        gStartingUp = False 'This is used to re-enable default section in siStartElement in ExpatXMLParser
        gWaitAppStartingComplete.Set()
    End Sub

    ''' <summary>
    ''' If creating gSpeech fails, StartUp_SpeechRemoting later throws on the Nothing reference, and
    ''' that exception is caught and logged there.
    ''' </summary>
    Private Sub StartUp_SpeakerClass()

        Try

            WriteMon("Startup", "Creating Speaker Client Interface Object...")
            gSpeech = New clsSpeech

        Catch ex As Exception
            WriteMon("Error", "Initializing speech interface class: " & ex.Message)
        End Try

    End Sub
    Private Sub StartUp_SpeechRemoting()

        Try
            WriteMon("Startup", "Initializing Speaker Client Interface")
            gSpeech.InitSpeechSystem()
        Catch ex As Exception
            WriteMon("Error", "Initializing speech remoting interface: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads last_event_time from powerfail.ini, falling back to the current time. It tries the
    ''' app's own date format first, then a general conversion. A result equal to DateTime.MinValue
    ''' (the value of Nothing) counts as a failure. If the date has changed, or it is now 5 AM or
    ''' later and the last time was before noon, each timer trigger of an ExecAtStartup event gets a
    ''' new security offset. This covers both the group's global conditions and the event's own
    ''' triggers.
    ''' </summary>
    Private Sub StartUp_TimeCheck()

        Dim last_time As DateTime
        Dim ev As Scheduler.Classes.EventClass = Nothing

        Dim sTime As String = System.DateTime.Now.ToString
        Try
            sTime = GetSettingWithFile("HomeSeer", "Settings", "last_event_time", DateToStringHSFormat(Now), "powerfail.ini")
        Catch ex As Exception
            sTime = DateToStringHSFormat(Now)
        End Try

        Try
            last_time = DateFromStringHSFormat(sTime)
        Catch ex As Exception
            last_time = Nothing
        End Try
        If last_time = Nothing Then
            Try
                last_time = Convert.ToDateTime(sTime)
            Catch ex As Exception
                last_time = Nothing
            End Try

            If last_time = Nothing Then
                last_time = Now
            End If
        End If

        Try
            ' If we changed days during downtime, time conditions need to be reinitialized.

            If (Date.Today <> last_time.Date) Or ((TimeOfDay >= #5:00:00 AM#) And (last_time.TimeOfDay < TimeSpan.FromHours(12))) Then

                ' loop throug all events and find ones with time triggers or time group conditions
                Dim events As List(Of Scheduler.Classes.EventClass) = EventManager.GetEvents("All Groups", "All Types")


                ' check each time based trigger to see if it was suppoused to execute between last_time to Time now
                ' check to see if it was suppoused to occur pre power failure
                ' and is past its exec time.
                For Each ev In events
                    If (Not ev Is Nothing) Then

                        If (ev.MiscCheck(evMISC.ExecAtStartup)) Then

                            ' do global conditions first
                            If (Not ev.EvGroup Is Nothing) Then
                                If ((Not ev.EvGroup.GlobalConditions Is Nothing) AndAlso (ev.EvGroup.GlobalConditions.Count > 0)) Then
                                    For Each trig As EvTrig_BASE In ev.EvGroup.GlobalConditions.GetAll
                                        If (Not trig Is Nothing) Then
                                            Select Case trig.TriggerType
                                                Case TRIGGER_TYPE.eTimer
                                                    CType(trig, EvTrig_TIME).security_offset = GenerateSecurityOffset
                                            End Select
                                        End If
                                    Next
                                End If
                            End If
                            ' then triggers
                            If (Not ev.Triggers Is Nothing) Then
                                For Each trig As EvTrig_BASE In ev.Triggers.GetAll
                                    If (Not trig Is Nothing) Then
                                        Select Case trig.TriggerType
                                            Case TRIGGER_TYPE.eTimer
                                                CType(trig, EvTrig_TIME).security_offset = GenerateSecurityOffset
                                        End Select
                                    End If
                                Next
                            End If
                        End If
                    End If

                Next ' ev
            End If

        Catch ex As Exception
            WriteMon("Error", "Startup (last time check) error-2, " & ex.Message)
        End Try

        Try
            ' Any error from DeleteGRMFiles is ignored, so it cannot stop startup.
            DeleteGRMFiles()

        Catch

        End Try

    End Sub


    ''' <summary>
    ''' Builds the page registry, then starts the HTTP server and checks every 10 ms until RunStatus
    ''' leaves RUN_STATUS_NOT_STARTED. The wait has no upper bound and ends only when the server
    ''' changes that status. POP mail client start errors are ignored.
    ''' </summary>
    Private Sub StartUp_WebServer()
        PageBuilderAndMenu.PageBuilderInit.InitPages()

        ' allow unsafe header parsing
        ASPHost.csutils.SetAllowUnsafeHeaderParsing20()

        Try
            ' The status is reset to not-started before starting, so the wait below cannot end
            ' early because of an earlier value.
            Web_UI_Util.RunStatus = Web_Server.run_status_values.RUN_STATUS_NOT_STARTED
            gWebServer.StartHTTPServer()
            Do
                Thread.Sleep(10)
            Loop While (Web_UI_Util.RunStatus = Web_Server.run_status_values.RUN_STATUS_NOT_STARTED)

        Catch ex As Exception
        End Try

        Try
            gPOPMail.InitPOPClient()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub StartUp_Plugins()

        ' PluginInit.Init runs outside the Try. An exception here reaches StartUp's Catch and
        ' skips every later startup step.
        PluginInit.Init()

        Try
            WriteMon("Startup", "Checking for available plug-ins")
            gHSPI.FindInterfaces()
            gHSPI.StartCheckTimer()


            Try
                WriteMon("Startup", "Initializing Plug-Ins")

                gHSPI.InitIOPlugins(True, False)



            Catch ex As Exception
                WriteMon("Error", "Initializing plugins: " & ex.Message)
            End Try


        Catch ex As Exception
            WriteMon("Error", "Exception starting Plug-Ins: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Creates HSDB and EventManager only if they are missing, then loads the configuration. The
    ''' save-item thread is started into DBThread only when LoadConfig returns True. Without it,
    ''' queued device saves are not written by that thread.
    ''' </summary>
    Private Sub StartUp_Database()

        Try

            If HSDB Is Nothing Then
                HSDB = New JsonDatabase
            End If

            If EventManager Is Nothing Then
                EventManager = New Scheduler.Classes.clsEventManager
            End If

            'This code moved from above to reflect all of the configuration detail is loaded/updated before processing the action - needed to ensure GroupUpdate actions are executed as exected
            If HSDB.LoadConfig(gConfigFilename, False) Then
                HSDB.SaveItemThreadInit(DBThread)
            Else
                WriteMon("Error", "Loading configuration failed, the database save item thread will not be started.")
            End If

            '[HomeSeer.Speech Changes]
            Try
                If Not gSpeech Is Nothing Then
                    Call gSpeech.VRChanged()
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception
            WriteMon("Error", "Exception starting database services, " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' RestoreSettings failures are logged and startup goes on. GetSunRiseSunSet has no Try here,
    ''' so its exceptions reach StartUp's handler.
    ''' </summary>
    Private Sub StartUp_GetSettings()

        WriteMon("Startup", "Loading Settings")

        Try
            RestoreSettings()
        Catch ex As Exception
            WriteMon("Error", "Loading settings: " & ex.Message)
        End Try

        WriteMon("Startup", "Settings Loaded.")

        ' Set up sun rise, sun set time.
        GetSunRiseSunSet()
    End Sub

    ''' <summary>
    ''' Creates the shared service objects in order. TechAddress wraps TechAddress_Real in a
    ''' synchronized Hashtable, so calls through it are serialized across threads. An exception
    ''' stops the creation of the remaining objects; for example, a failure in Web_Server leaves
    ''' gSendEmail, gPOPMail, gHSPI and gHSMedia unset.
    ''' </summary>
    Private Sub StartUp_CreateClasses_1()

        WriteMon("Startup", "Creating Class Objects...")

        Try
            TechAddress_Real = New Hashtable
            TechAddress = Hashtable.Synchronized(TechAddress_Real)
            gclsComPorts = New clsComPorts

            WriteMon("Startup", "COM port classes started.")
            hsiface = New hsapplication

            WriteMon("Startup", "Application interface class started.")

            gWebServer = New Web_Server

            WriteMon("Startup", "Web server class started.")

            gSendEmail = New SendMail
            WriteMon("Startup", "E-Mail SEND class started.")
            gPOPMail = New clsPOPMail
            WriteMon("Startup", "E-Mail RECEIVE class started.")
            gHSPI = New clsHSPI
            gHSMedia = New clsHSMedia
            WriteMon("Startup", "Plug-In Interface class started.")

        Catch ex As Exception
            WriteMon("Error", "Exception creating classes (1) - HomeSeer may NOT run properly! :" & ex.Message)
        End Try


    End Sub

    'clsVR gLegacyVR local voice recognition class.
    Private Sub StartUp_CreateClasses_2()

        Try

            gLegacyVR = New clsVR("Local")
            WriteMon("Startup", "Local voice recognition class started.")


        Catch ex As Exception
            WriteMon("Error", "Exception creating classes (2) - HomeSeer may NOT run properly! :" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the hssdecoder scan only while the SADProc setting is not True. The flag is saved as
    ''' True before the thread starts, so an interrupted scan is not repeated. If the stored text
    ''' cannot be parsed, the outer Catch skips the scan.
    ''' </summary>
    Private Sub StartUp_StartSADThread()

        Try
            If CBool(GetConfigSetting("HomeSeer", "Settings", "SADProc", "False").Trim) = True Then
                Exit Sub
            Else
                SaveConfigSetting("HomeSeer", "Settings", "SADProc", "True")
            End If

            Try

                SAD_Thread = New Thread(AddressOf SAD_Proc)
                SAD_Thread.Name = "HS SAD Proc"
                SAD_Thread.Priority = ThreadPriority.BelowNormal
                SAD_Thread.Start()

            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Prepares the install tree. It deletes four DLLs and the PluginSdk folder from the root,
    ''' empties Updates3, creates the working folders, and copies two DLLs into html\bin. On each
    ''' start it also clears url_temp* files, snapshots and, unless recordings are kept, captures. A
    ''' failure in the main block shows a message box, logs the error and skips the rest of that
    ''' block. The CSS files and Dashboards folders are handled after it, each in its own Try.
    ''' </summary>
    Private Sub StartUp_CreateDirectories()

        Dim local As String

        Try

            If File.Exists(FixPath(gExePath & "\Newtonsoft.Json.dll")) Then
                Try
                    File.Delete(FixPath(gExePath & "\Newtonsoft.Json.dll"))
                Catch ex As Exception
                    ' Do nothing, not a big deal if this fails
                End Try

            End If

            If File.Exists(FixPath(gExePath & "\PluginSdk.dll")) Then
                Try
                    File.Delete(FixPath(gExePath & "\PluginSdk.dll"))
                Catch ex As Exception
                    ' Do nothing, not a big deal if this fails
                End Try

            End If


            If File.Exists(FixPath(gExePath & "\Newtonsoft.Json.Schema.dll")) Then
                Try
                    File.Delete(FixPath(gExePath & "\Newtonsoft.Json.Schema.dll"))
                Catch ex As Exception
                    ' Do nothing, not a big deal if this fails
                End Try

            End If


            If File.Exists(FixPath(gExePath & "\Mail.dll")) Then
                Try
                    File.Delete(FixPath(gExePath & "\Mail.dll"))
                Catch ex As Exception
                    ' Do nothing, not a big deal if this fails
                End Try

            End If

        Catch ex As Exception

        End Try

        Try
            Try
                Try
                    If Directory.Exists(FixPath(gExePath & "\PluginSdk")) Then
                        Directory.Delete(FixPath(gExePath & "\PluginSdk"), True)
                    End If
                Catch ex As Exception
                    Console.WriteLine("Exception deleting PluginSdk folder or file: " + ex.Message)
                End Try
            Catch ex As Exception
                ' Do nothing, not a big deal if this fails
            End Try
            ' Keep the updates folder clean
            Try
                ' Updates3 is deleted and recreated below, so it starts every run empty. If the
                ' folder is missing, Directory.Delete throws and the updater.txt delete in the
                ' same Try is skipped.
                Directory.Delete(FixPath(gExePath & "\Updates3"), True)
                File.Delete(FixPath(gExePath) & "\updater.txt")

            Catch
            End Try

            ' jumpstart updates
            If Not Directory.Exists(FixPath(gExePath & "\Updates3")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Updates3"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Updates4")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Updates4"))
            End If

            'new updater V2
            If Not Directory.Exists(FixPath(gExePath & "\Updates4\Zips")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Updates4\Zips"))
            End If

            'Jumpstart updater

            If Not Directory.Exists(FixPath(gExePath & "\Updates3\Zips")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Updates3\Zips"))
            End If


            If Not Directory.Exists(FixPath(gExePath & "\html\Wave")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\Wave"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Wave")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Wave"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\wave_files")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\wave_files"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\bin")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\bin"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Logs")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Logs"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\Media")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Media"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\snapshots")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\snapshots"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\uploads")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\uploads"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\captures")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\captures"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\backups")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\backups"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\scripts")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\scripts"))
            End If

            ' A missing source DLL throws here, which skips Config, Selectors and the Temp cleanup
            ' that follow in this block.
            File.Copy(FixPath(gExePath & "\Scheduler.dll"), FixPath(gExePath & "\html\bin\Scheduler.dll"), True)

            File.Copy(FixPath(gExePath & "\bin\HomeSeer\ZenmeTo.dll"), FixPath(gExePath & "\html\bin\ZenmeTo.dll"), True)

            If Not Directory.Exists(FixPath(gExePath & "\Config")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Config"))
            End If


            If Not Directory.Exists(FixPath(gExePath & "\Config\Selectors")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Config\Selectors"))
            End If


            ' The cleanup of url_temp*, snapshots and captures happens only when Temp already
            ' existed. A run that has to create Temp leaves those folders untouched.
            If Not Directory.Exists(FixPath(gExePath & "\Temp")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\Temp"))
            Else

                'delete all temp files from temp directory
                Dim files() As String = Directory.GetFiles(FixPath(gExePath & "\Temp"), "url_temp*")
                If files.Length() > 0 Then
                    For Each f As String In files
                        Try
                            File.Delete(f)
                        Catch ex As Exception
                        End Try
                    Next
                End If

                files = Directory.GetFiles(FixPath(gExePath & "\html\snapshots"), "*")
                If files.Length() > 0 Then
                    For Each f As String In files
                        Try
                            File.Delete(f)
                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' The setting comes from hspi_HSTouch.ini. When it is True, captured files are
                ' kept across restarts.
                gKeepRecordings = CBool(Trim(GetSettingWithFile("", "Settings", "gKeepRecordings", "False", "hspi_HSTouch.ini")))
                If gKeepRecordings = False Then

                    files = Directory.GetFiles(FixPath(gExePath & "\html\captures"), "*")
                    If files.Length() > 0 Then
                        For Each f As String In files
                            Try
                                File.Delete(f)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If

            End If

        Catch ex As Exception

            MsgBox("Startup/System Files exception: " & ex.Message)
            WriteMon("Error", "Initializing required directories and files: " & ex.Message)

        End Try

        'Create the file if it does not exist, skip if it does. 
        Try
            ' The file is written only when it is missing. Any edits the user makes later are
            ' never overwritten.
            If Not File.Exists(FixPath(gExePath & "\html\css\Custom.css")) Then
                local = ""
                local = "/* HS3 ONLY - Add style elements to this file to customize your HomeSeer Web Interface */" & vbCrLf
                local = local & "/* Any style elements in this file that are a duplicate of one in STYLE.CSS will override STYLE.CSS */" & vbCrLf
                My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\html\css\Custom.css"), local, True)
            End If

        Catch ex As Exception

        End Try

        Try
            If Not File.Exists(FixPath(gExePath & "\html\custom.css")) Then
                My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\html\custom.css"), "/*custom css to be included if needed*/", True)
            End If
        Catch ex As Exception

        End Try

        Try
            If Not Directory.Exists(FixPath(gExePath & "\html\images\Dashboards")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\images\Dashboards"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\images\Dashboards\Uploaded")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\images\Dashboards\Uploaded"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\images\Dashboards\Backgrounds")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\images\Dashboards\Backgrounds"))
            End If

            If Not Directory.Exists(FixPath(gExePath & "\html\Dashboards\Cards\Custom")) Then
                Directory.CreateDirectory(FixPath(gExePath & "\html\Dashboards\Cards\Custom"))
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Runs once, guarded by the EventDeviceActionControlValueMigrationDone setting. It fills the
    ''' device-action control values of every event, saves all events, and only then sets the flag.
    ''' An exception leaves the flag False, so the migration is tried again at the next start.
    ''' </summary>
    Private Sub EventDeviceActionControlValueMigration()
        Try
            If Not Convert.ToBoolean(GetConfigSetting("HomeSeer", "Migration", "EventDeviceActionControlValueMigrationDone", "False").Trim) Then
                WriteMon("Info", "Migrating control values for event device actions...")
                Dim events As List(Of Scheduler.Classes.EventClass) = EventManager.GetEvents("All Groups", "All Types")
                For Each ev As Scheduler.Classes.EventClass In events
                    If (Not ev Is Nothing) Then
                        ev.PopulateDeviceActionControlValue()
                    End If
                Next
                DoDBConfigItem(DBDoWhat.EventsFull, Nothing, 0)
                SaveConfigSetting("HomeSeer", "Migration", "EventDeviceActionControlValueMigrationDone", "True")
                WriteMon("Info", "Migration done.")
            End If
        Catch ex As Exception
            WriteMon("Error", "Error while migrating control values for event device actions: " & ex.Message)
        End Try

    End Sub

    Public Function RegistrationErrorString() As String

        RegistrationErrorString = clsRegister.LastErrorString

    End Function

    Public Function IsRegistered() As Boolean


        If (clsRegister.GetRegistrationStatus(clsRegister.HS_LIC_FILE) = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED) Then Return True

        IsRegistered = False

    End Function

    Public Function IsTrial() As Boolean


        If (clsRegister.GetRegistrationStatus(clsRegister.HS_LIC_FILE) = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL) Then Return True

        IsTrial = False

    End Function

    ''' <summary>
    ''' Only the PROFESSIONAL_STD and EXPRESSPLUS_STD editions count as standard.
    ''' </summary>
    Public Function IsStandardEdition() As Boolean


        Dim e As clsRegister.editions
        e = clsRegister.GetHSEdition()

        If (e = clsRegister.editions.PROFESSIONAL_STD) Or (e = clsRegister.editions.EXPRESSPLUS_STD) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function LicenseID() As String

        Return clsRegister.GetLicenseID("valbedex")

    End Function

    Public Function TrialDaysLeft() As Integer

        TrialDaysLeft = clsRegister.DaysLeftOnTrial("valbedex")

    End Function


    ''' <summary>
    ''' Logs the registration state and returns True only for TRIAL and REGISTERED. A trial with
    ''' more than 7 days left logs at Startup level; 7 or fewer logs a warning that names the
    ''' edition. gLicenseID and gPassword are filled outside the Try, so failures there reach
    ''' StartUp's handler. When EXEVersion compares newer than gLastRunVersion, which ShutDownApp
    ''' saves, Recheck_LF(True) runs.
    ''' </summary>
    Private Function StartUp_CheckMoney() As Boolean

        Dim Status As HomeSeerAPI.Enums.REGISTRATION_MODES
        StartUp_CheckMoney = False

        Try
            Status = clsRegister.GetRegistrationStatus(clsRegister.HS_LIC_FILE)

            Select Case Status
                Case HomeSeerAPI.Enums.REGISTRATION_MODES.UNREGISTERED_EXPIRED
                    WriteMon("Warning", "This version of HomeSeer is not registered and is currently disabled")

                Case HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL
                    If clsRegister.DaysLeftOnTrial(clsRegister.HS_LIC_FILE) > 7 Then
                        WriteMon("Startup", "This version of HomeSeer is not registered and is running as a trial, " & clsRegister.DaysLeftOnTrial(clsRegister.HS_LIC_FILE) & " days remaining.")
                    Else
                        WriteMon("Warning", "This " & clsRegister.GetHSEdition.ToString & " version of HomeSeer is not registered and is running as a trial, " & clsRegister.DaysLeftOnTrial(clsRegister.HS_LIC_FILE) & " days remaining.")
                    End If
                    StartUp_CheckMoney = True

                Case HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED
                    WriteMon("Startup", "This version of HomeSeer is registered as a " & clsRegister.GetHSEdition.ToString & " version.")
                    StartUp_CheckMoney = True

                Case Else
                    WriteMon("Error", "This version of HomeSeer is not registered and is currently disabled")

            End Select


        Catch ex As Exception

        End Try

        gLicenseID = clsRegister.GetLicenseID("valbedex").ToString
        gPassword = clsRegister.GetRegPassword("valbedex")

        If Not gLastRunVersion = "" Then
            If CompareFileVersion(Scheduler.Global_Vars.EXEVersion, gLastRunVersion) > 0 Then
                Recheck_LF(True)
            End If
        End If

    End Function

    ''' <summary>
    ''' Loads the power-fail settings and clamps PowerfailDelay to 0–600 seconds; a value above 600
    ''' is saved back as 600. When recovery is enabled and this is not the first run, an unclean
    ''' last shutdown triggers recovery. Otherwise, recovery runs when last_event_time is more than
    ''' 5 minutes old. Example: delay 30, clean shutdown, last event 10 minutes ago: it waits 30
    ''' seconds, then calls PowerFailRecover once.
    ''' </summary>
    Private Sub StartUp_PowerFailRecovery()

        Dim last_time_check As DateTime

        Try
            ' Do powerfail stuff
            EnablePowerfail = Convert.ToBoolean(GetConfigSetting("HomeSeer", "Settings", "EnablePowerfail", CStr(False)))
            PowerfailHours = CInt(GetConfigSetting("HomeSeer", "Settings", "PowerfailHours", CStr(12)))
            PowerfailNoScripts = Convert.ToBoolean(GetConfigSetting("HomeSeer", "Settings", "PowerfailNoScripts", CStr(True)))
            PowerfailDelay = Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "PowerfailDelay", "30"))

            If PowerfailDelay > 600 Then
                PowerfailDelay = 600
                WriteMon("Warning", "Maximum time for power failure recovery delay is 10 minutes.  The setting has been changed.")
                SaveConfigSetting("HomeSeer", "Settings", "PowerfailDelay", PowerfailDelay.ToString)
            End If
            Try
                Dim sTime As String = ""
                Try
                    sTime = GetSettingWithFile("HomeSeer", "Settings", "last_event_time", DateToStringHSFormat(Now), "powerfail.ini")
                Catch ex As Exception
                    sTime = DateToStringHSFormat(Now)
                End Try

                Try
                    last_time_check = DateFromStringHSFormat(sTime)
                Catch ex As Exception
                    last_time_check = Nothing
                End Try
                ' If reading the settings throws before this point, last_time_check stays at
                ' DateTime.MinValue. The elapsed-minutes test below is then true.
                If last_time_check = Nothing Then
                    Try
                        last_time_check = Convert.ToDateTime(sTime)
                    Catch ex As Exception
                        last_time_check = Nothing
                    End Try

                    If last_time_check = Nothing Then
                        last_time_check = Now
                    End If
                End If


            Catch ex As Exception
                last_time_check = Now
            End Try
        Catch ex As Exception
            WriteMon("Error", "Exception (1) checking powerfailure recovery data: " & ex.Message)
        End Try


        ' OK have we been "powered kaput" for more than the allowed hours?
        ' if the first time run file does not exist, this is the
        ' first time running this version with powerfail recovery code in it
        ' so try to "recover" even though possibly running the system for the first time
        Try
            If (PowerfailDelay < 0) Then PowerfailDelay = 0
            ' Built only for the log text. The actual wait below uses PowerfailDelay * 1000 ms.
            Dim ts As New TimeSpan(0, 0, PowerfailDelay)
            If EnablePowerfail Then
                Dim prev_recovered As Boolean = False

                ' check it to see of the last shutdown was a nice one
                ' because we don't recover from those
                If Not gFirstTimeRun Then
                    If (Not gLastShutdownOK) Then

                        ' recover real power failure
                        If (PowerfailDelay > 0) Then
                            WriteMon("Startup", "Powerfail Recovery will take place in " & (FormatTimeSpan(ts, True, True, True)))
                            Thread.Sleep(PowerfailDelay * 1000)
                        End If
                        prev_recovered = True
                        hsiface.PowerFailRecover()
                    End If
                End If


                If Not (prev_recovered) Then
                    If (Now.Subtract(last_time_check).TotalMinutes > 5) Then
                        If (PowerfailDelay > 0) Then
                            WriteMon("Startup", "Powerfail Recovery will take place in " & (FormatTimeSpan(ts, True, True, True)))
                            Thread.Sleep(PowerfailDelay * 1000)
                        End If
                        hsiface.PowerFailRecover()
                    End If
                End If

            End If

        Catch ex As Exception
            WriteMon("Error", "Exception (2) checking powerfailure recovery data: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns without action when running as a service or when the watchdog is disabled. Otherwise
    ''' the watchdog executable is launched from gExePath, and only when the file exists and no
    ''' process with that name is running.
    ''' </summary>
    Private Sub StartSentry()
        If RunningAsService = True Then
            Exit Sub
        End If
        If gSWWatchdogEnabled = False Then
            WriteMon("Startup", "HSSentry is disabled in Setup, sentry will not be started.")
            Exit Sub
        End If

        WriteMon("Startup", "Starting HSSentry watchdog.")

        Dim sentryExe = "HS4Sentry.exe"
        Dim sentryexepath = FixPath(gExePath & "\" & sentryExe)
        Console.WriteLine("Sentry path: " & sentryexepath)
        If File.Exists(sentryexepath) AndAlso IsEXERunning(sentryExe) = False Then
            WriteMon("Startup", "Starting the VALBEDEX Sentry EXE")
            LaunchApp(sentryexepath, "", gExePath, ProcessPriorityClass.Normal)
        End If

    End Sub


    ''' <summary>
    ''' The Find thread is not a background thread. It runs until FindProc sees gInShutDown.
    ''' </summary>
    Public Sub StartFindService()

        Dim FindThread As Thread
        FindThread = New Thread(AddressOf Me.FindProc)
        FindThread.Name = "DYNDNSThread"

        FindThread.Start()

    End Sub

    ''' <summary>
    ''' Ticks once a second. delay starts at 300, so the first registration is immediate; after that
    ''' it repeats every 300 ticks (about 5 minutes). While the service is disabled, delay keeps
    ''' growing, so re-enabling it registers on the next tick. The local IP is the host's first IPv4
    ''' address, unless the bind setting contains ".".
    ''' </summary>
    Public Sub FindProc()

        Dim delay As Integer = 300

        Do
            If gInShutDown = True Then Exit Do

            If gDisableFindService = False Then
                If delay >= 300 Then
                    delay = 0
                    Try
                        Dim lip As String = GetIPv4_6(Dns.GetHostEntry(Dns.GetHostName), System.Net.Sockets.AddressFamily.InterNetwork).ToString
                        Dim bip As String = GetConfigSetting("HomeSeer", "Settings", "gServerAddressBind", "(No Binding)").Trim
                        If bip.Contains(".") Then
                            lip = bip
                        End If

                        Try
                            ' wanip is kept between ticks. If this lookup throws, the last good
                            ' WAN address is reused, and registration happens only while it is not
                            ' "".
                            wanip = GetMyWANIP()
                        Catch ex As Exception

                        End Try

                        If wanip <> "" Then
                            Dim ComputerName As String = gThisHostName
                            ' gThisHostName is used only when it is "VALBEDEX Web Control" or empty.
                            ' Any other value is replaced by gWebPageTitle.
                            Select Case ComputerName
                                Case "VALBEDEX Web Control", ""
                                    'Do nothing, use gThisHostName
                                Case Else
                                    ComputerName = gWebPageTitle
                            End Select

                            ' URL-encoding keeps spaces and "&" in the name from breaking the
                            ' query string built below.
                            ComputerName = HttpUtility.UrlEncode(ComputerName)

                            Dim reg = "/find/default.aspx?srcip=" & wanip & "&localip=" & lip & "&machine=" & ComputerName & "&port=" & gWebSvrPort.ToString & "&lic=" & clsRegister.GetLicenseID("valbedex").ToString

                            RegsiterWithFind(reg)

                        End If


                    Catch ex As Exception
                        Console.WriteLine("Error in FindProc: " & ex.Message)
                    End Try


                End If
            End If

            Thread.Sleep(1000)
            delay = delay + 1
        Loop


    End Sub

    ''' <summary>
    ''' Sends a GET request to the Find host with the given path and throws the response away. Every
    ''' error is ignored.
    ''' </summary>
    Private Sub RegsiterWithFind(ByVal url As String)
        Try

            Dim myWebClient As System.Net.WebClient = New System.Net.WebClient()
            Try
                myWebClient.DownloadData("https://find.example" & url)
            Finally
                myWebClient.Dispose()
            End Try
        Catch ex As Exception
        End Try

    End Sub
#End Region

#Region "ShutDown"
    ''' <summary>
    ''' Only sets flags and kills the watchdog. The StartUp wait loop sees gStartShutdown and runs
    ''' ShutDownApp on the startup thread. gShutDownComplete is reset first, so ShutDownApp's guard
    ''' does not skip the work.
    ''' </summary>
    Public Sub ShutDown(ByVal RestartSystem As Boolean, ByVal Update As Boolean)

        WriteMon("Warning", "Request from UI to shutdown")

        gShutDownComplete = False

        gStartShutdown = True
        gRestartSystem = RestartSystem
        gUpdate = Update
        KillUnmanagedProcess("HS4Sentry")

    End Sub

    Dim gStartShutdown As Boolean

    Dim gRestartSystem As Boolean
    Dim gUpdate As Boolean
    ''' <summary>
    ''' An installer file name, relative to gExePath, that is used when gUpdate is set. Quote
    ''' characters are removed before it is wrapped in quotes for msiexec.
    ''' </summary>
    Public gUpdateFile As String = ""

    ''' <summary>
    ''' Runs the shutdown script, then passes the gInShutDown guard once. After that it saves
    ''' filters and the version, stops scripting, plugins and plugin comms, and stops the DB save
    ''' thread. It then flushes energy and history data, marks a clean shutdown, and stops email.
    ''' Finally it may start the installer, closes logging, may reboot, and sets gShutDownComplete
    ''' last.
    ''' </summary>
    Public Sub ShutDownApp()

        If gShutDownComplete = True Then Exit Sub

        WriteMon("Shutdown", "Running shutdown script ...")
        'shutdown script
        Try

            If File.Exists(FixPath(gExePath & "\scripts\" & gShutdownScript)) Then

                TriggerRunScript(gShutdownScript, True, 0, "", True, "Shutdown", "", -1, "", Nothing, 0, True)
                Try
                    ' The wait is read in seconds from settings, with a default of 5, giving 5,000
                    ' ms. A value that cannot be converted is logged and the wait is skipped.
                    Thread.Sleep(Convert.ToInt32(GetConfigSetting("HomeSeer", "Settings", "ShutdownScriptWaitSecs", "5")) * 1000)
                Catch ex As Exception
                    WriteMon(ELogType.Error, "HomeSeer", "Error reading INI file setting ShutdownScriptWaitSecs: " & ex.Message)
                End Try
            End If
        Catch ex As Exception

        End Try
        WriteMon("Shutdown", "Shutdown Script Completed")
        If gInShutDown = True Then Exit Sub

        WriteMon("Shutdown", "Application shutdown at " & Date.Now)

        gInShutDown = True

        Dim serializerSettings As Newtonsoft.Json.JsonSerializerSettings = New Newtonsoft.Json.JsonSerializerSettings
        ' TypeNameHandling.Auto writes a type name wherever an object's runtime type differs from
        ' its declared type. Any reader of filters_save.json needs the same setting to get the
        ' derived types back.
        serializerSettings.TypeNameHandling = TypeNameHandling.Auto

        Try
            If Global_UtilsVALBEDEX.functions.FiltersList IsNot Nothing Then
                Dim serializedFilters As String = JsonConvert.SerializeObject(Global_UtilsVALBEDEX.functions.FiltersList, serializerSettings)
                File.WriteAllText(FixPath(gExePath & "\Data\filters_save.json"), serializedFilters)
            Else
                WriteMon(ELogType.Debug, "HomeSeer", "Filters list is null, skip writing it to filters_save.json")
            End If
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Exception while writing filters to filters_save.json - message : {ex.Message}")
        End Try

        KillUnmanagedProcess("HS4Sentry")
        KillUnmanagedProcess("ffmpeg")

        Try
            Dim temp As String = GetConfigSetting("HomeSeer", "Settings", "gLastRunVersion", "")
            ' The saved version is what StartUp_CheckMoney compares against EXEVersion on the next
            ' start.
            SaveConfigSetting("HomeSeer", "Settings", "gLastRunVersion", EXEVersion)
        Catch ex As Exception
        End Try

        Try
            Trigger.ShutdownScripting()
        Catch
        End Try

        WriteMon("Shutdown", "Shutting down plug-ins ...")

        Application.DoEvents()

        Try
            gHSPI.ShutdownIO()
        Catch ex As Exception
        End Try

        'Plugin communication closure
        Try
            WriteMon("Shutdown", "Shutting down plug-in Comms ...")

            Call PluginInit.ShutDown()

        Catch
        End Try
        Try
            gInHomeSeer = Nothing
        Catch
        End Try

        ' save the configuration
        WriteMon("Shutdown", "Saving Data ...")

        ' Called without a null check, so it relies on StartUp_Database having created HSDB.
        HSDB.StopSaveItemThread(DBThread)


        ' if we have an energy system, save the queued power usage data for this session
        Try
            Dim e As EnergyMod.Energy
            If (HSDBEnergy Is Nothing = False) Then
                If ((Not EnergyList Is Nothing) AndAlso (EnergyList.Count >= 1)) Then
                    ' dump the history info
                    Dim AllOK As Boolean = True
                    ' Stores every queued energy entry. A single failed AddUpdateEnergy marks the
                    ' whole save as not OK, but the loop continues and one message is logged at
                    ' the end.
                    For i As Integer = 0 To EnergyList.Count - 1
                        e = EnergyList.GetByIndex(i)
                        If Not e Is Nothing AndAlso HSDBEnergy.AddUpdateEnergy(e) = False Then
                            AllOK = False
                        End If
                    Next i
                    If AllOK = False Then
                        WriteMon("Database", "The energy data was NOT saved successfully.")
                        Application.DoEvents()
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Energy", "The energy data was NOT saved successfully: " & ex.Message)
            Application.DoEvents()

        End Try

        Try
            If (gHistoryRecorder IsNot Nothing) Then gHistoryRecorder.Shutdown()
        Catch ex As Exception
            WriteMon("History", "The device history data was NOT saved successfully: " & ex.Message)
        End Try

        ' Written to shutdown.ini. StartUp_PowerFailRecovery skips the unclean-shutdown branch
        ' when gLastShutdownOK is True.
        SaveConfigSetting("HomeSeer", "Settings", "gLastShutdownOK", "True", False, "shutdown.ini")

        Try
            WriteMon("Shutdown", "Shutting down email ...")
            gPOPMail.ShutdownPOPClient()
        Catch
        End Try

        Try
            gSendEmail.gSendMailThread.Abort()
            If gPOPMail.PopThread IsNot Nothing Then
                gPOPMail.PopThread.Abort()
            End If
        Catch
        End Try

        Application.DoEvents()

        Try
            gHSPI.CheckPluginsEXETerminated()
        Catch
        End Try

        If gUpdate Then

            Try
                ' The old installer log is removed before msiexec is started with a /Log path to
                ' the same file.
                File.Delete(gExePath + "\html\hs4update.txt")
            Catch ex As Exception
            End Try

            Dim updateFile As String = If(gUpdateFile, "").Replace(Chr(34), "")
            Dim psi As ProcessStartInfo = New ProcessStartInfo()
            psi.FileName = "msiexec"
            psi.Arguments = "/i " + Chr(34) + gExePath + "\" + updateFile + Chr(34) + " /quiet /forcerestart /Log " + Chr(34) + gExePath + "\html\hs4update.txt" + Chr(34)
            Process.Start(psi)
        End If

        Try

            WriteMon("Shutdown", "-------------------------------------------------------------------")
            WriteMon("Shutdown", "             HomeSeer Successfully Shut Down Now                   ")
            WriteMon("Shutdown", "-------------------------------------------------------------------")

        Catch
        End Try


        Try
            If (gLogSystem IsNot Nothing) Then gLogSystem.ShutdownLogging()
        Catch

        End Try

        Try
            gLogSystem = Nothing
            HSDBLog = Nothing

        Catch

        End Try
        If gRestartSystem Then
            ' Reboots Windows only when ShutDown was called with RestartSystem set. This happens
            ' after logging has already been shut down.
            WindowsController.ExitWindows(RestartOptions.Reboot, True)
        End If

        gShutDownComplete = True

    End Sub

    Public Function IsShutdown() As Boolean
        Return gShutDownComplete
    End Function

    Public Function GetServerHost() As String
        GetServerHost = gServerHost
    End Function

    Public Sub StartClientRemoting()
        Try
            clsRemoteAppService.Init()
        Catch ex As Exception
            WriteMon("Error", "Starting Remote Application Interface: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "MyHomeSeer Function"

    ''' <summary>
    ''' A handshake flag between MyHSStartStop and MYHS_ConnectionThread. The controller sets it
    ''' True to ask the loop to exit, and the thread sets it back to False when it finishes.
    ''' </summary>
    Private MyHSThread As Thread
    Private RestartThread As Boolean = False

    ''' <summary>
    ''' Reads both MyHS settings on every call. It starts a new, non-background connection thread
    ''' only when MyHS is enabled.
    ''' </summary>
    Public Sub StartUp_MYHS()
        gMyHomeSeerEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gMyHomeSeerEnabled", "True"))
        gMyHSAutoCreateHSTouchUsers = CBool(GetConfigSetting("HomeSeer", "Settings", "gMyHSAutoCreateHSTouchUsers", "True"))

        If gMyHomeSeerEnabled Then
            MyHSThread = New Thread(AddressOf MYHS_ConnectionThread)
            MyHSThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' A start request is ignored when MyHS is disabled; a stop request is not. Either way, a
    ''' running thread is asked to exit and given up to 6 waits of 500 ms (3 seconds) to clear
    ''' RestartThread. The start path then launches a new thread. With WaitForConnect set, it polls
    ''' MyHSIsConnected without sleeping for up to 45,000 ms.
    ''' </summary>
    Public Sub MyHSStartStop(ByVal start As Boolean, ByVal WaitForConnect As Boolean)
        gMyHomeSeerEnabled = CBool(GetConfigSetting("HomeSeer", "Settings", "gMyHomeSeerEnabled", "True"))
        If (gMyHomeSeerEnabled = False) And (start = True) Then
            Exit Sub
        End If

        MyHSIsConnected = False

        If start = True Then
            ' start the server
            WriteMon("Info", "Starting the MyHS Service...")

            Dim t As Integer

            If (MyHSThread IsNot Nothing) Then
                RestartThread = True
                t = 0
                Do
                    If t >= 6 Then
                        RestartThread = False
                        Exit Do
                    End If
                    Thread.Sleep(500)
                    t += 1
                Loop While RestartThread
                Try
                    MyHSThread.Abort()
                Catch ex As Exception

                End Try
                MyHSThread = Nothing
            End If

            Call StartUp_MYHS()

            If WaitForConnect = True Then
                Dim sw As Stopwatch = New Stopwatch
                sw.Start()
                Do
                    If MyHSIsConnected = True Then
                        Exit Do
                    End If
                Loop Until sw.ElapsedMilliseconds > 45000

            End If

        Else ' stop the server
            WriteMon("Info", "Stopping the MyHS Service...")

            Dim t As Integer

            If (MyHSThread IsNot Nothing) Then
                RestartThread = True
                t = 0
                Do
                    If t >= 6 Then
                        RestartThread = False
                        Exit Do
                    End If
                    Thread.Sleep(500)
                    t += 1
                Loop While RestartThread
                Try
                    ' Both the stop path and the start path abort the thread after the
                    ' handshake wait.
                    MyHSThread.Abort()
                Catch ex As Exception

                End Try

                MyHSThread = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards a device change only while the MyHS client socket is connected. When any object in
    ''' the chain is Nothing, a debug line is written only if the DEBUG_MYHS bit is set in gDebug. A
    ''' client that exists but is disconnected is skipped silently.
    ''' </summary>
    Public Sub MYHS_ReportDeviceChange(ByRef dv As DeviceClass, ByVal newval As Double, ByVal oldval As Double)
        Try
            If myhs IsNot Nothing AndAlso myhs.MyHSConnection IsNot Nothing AndAlso myhs.MyHSConnection.Client IsNot Nothing Then
                If myhs.MyHSConnection.Client.Connected = True Then
                    myhs.MyHSConnection.DeviceChange(dv, newval, oldval)
                End If
            ElseIf (gDebug And DEBUG_MYHS) = DEBUG_MYHS Then
                WriteMon(ELogType.Debug, "Unable to queue device change for MyHS since the system is not connected to MyHS")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each outer pass sets port 10300 and fetches the tunnel server address, then loops once a
    ''' second. With no live connection, it waits 10 seconds before connecting and another 10 after
    ''' a failure, so retries come about every 21 seconds. A live connection is dropped after 30
    ''' seconds waiting for an ack or 180 seconds with no reads. It re-registers every 120 seconds.
    ''' An exception disconnects and starts a new outer pass.
    ''' </summary>
    Private Sub MYHS_ConnectionThread()

        Dim RegTimer As DateTime = Date.Now

        ' create a connection and check for errors, and try again after a while
        Do
            RestartThread = False

            myhs.portnum = 10300
            myhs.ServerAddress = myhs.GetTunnelServerAddress()
            Try
                Do

                    If ((RestartThread = True) OrElse (ShuttingDown() = True)) Then
                        Exit Do
                    End If

                    If Not myhs.MyHSConnection Is Nothing Then
                        If myhs.MyHSConnection.Client Is Nothing OrElse myhs.MyHSConnection.Client.Connected = False Then
                            Thread.Sleep(10000)

                            If myhs.Connect() = False Then
                                MyHSIsConnected = False
                                Thread.Sleep(10000)
                            Else
                                MyHSIsConnected = True
                            End If
                        Else
                            If myhs.MyHSConnection.WaitingForAck = True AndAlso
                                        DateDiff(DateInterval.Second, myhs.MyHSConnection.WaitingForAckStart, DateTime.Now) >= 30 Then
                                Try
                                    MyHSIsConnected = False
                                    myhs.Disconnect()
                                    Thread.Sleep(2000)

                                Catch ex As Exception

                                End Try
                            End If
                            ' RegTimer starts when the thread starts, so the first RegisterHS call
                            ' happens 120 seconds after that, provided a connection is up.
                            If DateDiff(DateInterval.Second, RegTimer, DateTime.Now) >= 120 Then
                                RegTimer = DateTime.Now
                                myhs.MyHSConnection.RegisterHS()

                            End If

                            If Not myhs.MyHSConnection Is Nothing AndAlso DateDiff(DateInterval.Second, myhs.MyHSConnection.LastReadTime, DateTime.Now) >= 180 Then
                                'We have not heard from MyHS in over 3 minutes

                                MyHSIsConnected = False
                                WriteMon("Warning", "Have not heard from MyHS in over 3 minutes, disconnecting for re-connection.")
                                myhs.Disconnect()

                                Thread.Sleep(10000)
                            End If
                        End If
                    Else


                        If myhs.Connect() = False Then
                            MyHSIsConnected = False
                            Thread.Sleep(10000)
                        Else
                            MyHSIsConnected = True
                        End If

                    End If

                    If ShuttingDown() = True Then
                        Try
                            MyHSIsConnected = False
                            myhs.Disconnect()
                            Exit Do
                        Catch

                        End Try
                    End If
                    Thread.Sleep(1000)

                Loop
            Catch ex As Exception

                ' there was an exception, try to kill the connection

                Try
                    If Not myhs Is Nothing Then
                        MyHSIsConnected = False
                        myhs.Disconnect()
                    End If
                Catch

                End Try

                Thread.Sleep(1000)

                ' keep trying to re-connect
                ' this will skip normal termination
                ' and cause a re-try
                Continue Do
            End Try
            Exit Do

        Loop

        ' finally.
        If Not myhs Is Nothing Then
            Try
                myhs.Disconnect()
            Catch
            End Try

        End If

        ' Cleared after the final disconnect, which lets MyHSStartStop's wait loop see that the
        ' thread has finished.
        RestartThread = False

    End Sub
#End Region
End Class
End Namespace
