Imports System.IO
Imports System.Management
Imports System.Reflection
Imports System.Threading
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports SyvoNia.AlvoTra
Imports ZenmeTo.DashboardManager
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Global_Lists
Imports Scheduler.Global_Utils
Imports Scheduler.Global_Vars
Imports Scheduler.Global_Vars2
Imports Scheduler.Modules

Namespace SyvoNia
    ''' <summary>
    ''' Keeps the configuration as five JSON files (devices, events, event groups, counters, timers)
    ''' in one folder under the Data folder. It loads them at start-up, and a background thread
    ''' writes them back. Callers never write files directly: they call the Queue* methods, which
    ''' put a task kind on a deduplicated queue, and SaveItemThreadProc drains that queue after a
    ''' wait of up to five minutes, or sooner when an event save forces it.
    ''' </summary>
    Friend Class JsonDatabase

        ''' <summary>
        ''' These names are joined to DbFolderPath by the Get*File helpers. Each write also uses
        ''' sibling files with ".temp" and ".bak" appended to the name, and the events file also
        ''' keeps a ".last" copy.
        ''' </summary>
        Private Const DeviceFileName As String = "devices.json"
        Private Const EventFileName As String = "events.json"
        Private Const EventGroupFileName As String = "eventgroups.json"
        Private Const CounterFileName As String = "counters.json"
        Private Const TimerFileName As String = "timers.json"

        ''' <summary>
        ''' Pending save task kinds. AddSaveToQueue adds to it and skips kinds already present, and
        ''' the save thread copies and clears it. Both of them SyncLock on this queue object itself.
        ''' </summary>
        Private _dataEventTasks As Queue(Of DBDoWhat)
        ''' <summary>
        ''' Devices changed since the last device check, keyed by HSRef. QueueDeviceSave fills it,
        ''' and the save thread swaps it for a new empty dictionary roughly every ten seconds during
        ''' its wait.
        ''' </summary>
        Private _updatedDevices As Dictionary(Of Integer, DeviceClass)
        ''' <summary>
        ''' Holds only the trimmed folder name, for example "Default.json". The full path is always
        ''' rebuilt by the DbFolderPath getter.
        ''' </summary>
        Private _dbFolderName As String = ""

        Private Property DbFolderPath As String
            Get
                ' Always roots the stored name under the executable's Data folder. For example,
                ' the name "Default.json" resolves to gExePath\Data\Default.json. This is why
                ' callers pass only Path.GetFileName of a path: any directory part they passed
                ' would be kept as a sub-path under Data.
                Return Global_Utils.FixPath($"{gExePath}\Data\{_dbFolderName}")
            End Get
            Set(value As String)
                ' Trim means a name with surrounding spaces, such as " Main.json ", maps to the
                ' same folder as "Main.json".
                _dbFolderName = value.Trim
            End Set
        End Property

        Private _inConfigSave As Boolean
        ''' <summary>
        ''' Set by QueueEventSave so that the save thread's wait loop ends within about a second.
        ''' The wait loop clears it when it sees it.
        ''' </summary>
        Private ForceImmediateSave As Boolean
        ''' <summary>
        ''' Set only by the save thread, when shutdown is flagged and its queue is empty.
        ''' StopSaveItemThread polls this flag.
        ''' </summary>
        Private ShutDown As Boolean

        ''' <summary>
        ''' Serialises the events write, because every events save streams to the same fixed ".temp"
        ''' file and then moves it.
        ''' </summary>
        Private EventWriteLock As New Object

        Friend Sub New()
            ' The collections must exist before any Queue* call or save thread start, since those
            ' methods use them without null checks.
            InitializeQueue()
        End Sub

        Friend Sub UpdateFolderName(newName As String)
            ' Goes through the DbFolderPath setter, so the name is trimmed and later resolved
            ' under the Data folder.
            DbFolderPath = newName
        End Sub

        Private Sub InitializeQueue()
            ' Creates each collection only when it is missing, so a second call keeps any work
            ' already queued.
            If _dataEventTasks Is Nothing Then _dataEventTasks = New Queue(Of DBDoWhat)
            If _updatedDevices Is Nothing Then _updatedDevices = New Dictionary(Of Integer, DeviceClass)
        End Sub

        ''' <summary>
        ''' Backup Json file names into data folder - foldername = Data/Default.json
        ''' </summary>
        ''' <param name="foldername"></param>
        Private Sub BackupConfigForUpdate(foldername As String)
            Try
                ' The parameter is used as a folder path. Its base name (without extension) and
                ' its parent directory are used to build a sibling backup folder.
                Dim jsonfilename As String = Path.GetFileNameWithoutExtension(foldername)
                Dim currentdirectory As String = Path.GetDirectoryName(foldername)

                ' For a folder ...\Data\Default.json, the backup folder becomes
                ' ...\Data\Default_before_ plus the assembly file version plus ".json". The backup
                ' is therefore tied to the running build.
                Dim backupnewname As String = Global_Utils.FixPath(currentdirectory & "/" & jsonfilename & "_before_" & Global_Utils.GetAssemblyFileVersion & ".json")

                ' The existing backup folder acts as the marker, so each configuration folder is
                ' backed up at most once per assembly version.
                If Not Directory.Exists(backupnewname) Then

                    Directory.CreateDirectory(backupnewname)

                    ' Copies only the top-level files, not subfolders. Directory.GetFiles throws
                    ' when the path is missing or is a file, for example an .HSD file; the Catch
                    ' below logs that and loading continues.
                    For Each fiile As String In Directory.GetFiles(foldername)
                        File.Copy(fiile, Global_Utils.FixPath(backupnewname & "/" & Path.GetFileName(fiile)))
                    Next
                    Global_Utils.WriteMon(ELogType.Info, "HomeSeer", "Upgrade detected, configuration backed up to " & backupnewname)
                End If
            Catch ex As Exception
                WriteMon("Error", $"Unable to back up configuration before upgrade: {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Handles three cases. An existing .HSD file is imported. A .HSD path that does not exist
        ''' is redirected to a JSON folder of the same base name. Anything else is loaded as a JSON
        ''' folder. Afterwards device priorities, categories and the dashboard manager are rebuilt,
        ''' whatever the result of the load.
        ''' </summary>
        Friend Function LoadConfig(folderName As String, clear As Boolean) As Boolean
            Dim loaded As Boolean

            WriteMon(ELogType.Info, "HomeSeer", $"Loading configuration: {folderName}")

            ' Automations stay paused while the global device and event collections are replaced,
            ' and are resumed further down in this method.
            gAutomationEnginePaused = True   ' shut down automations
            Global_UtilsVALBEDEX.functions.ResetAllEventFilters()
            ' Only names ending in ".json" take this branch. With clear set, every device and
            ' event is removed before loading. The folder creation is attempted with any error
            ' ignored. It runs before the name is rooted under Data, so a bare name resolves
            ' against the current directory.
            If folderName.ToLower().EndsWith(".json") Then ' this is a mess, sort it out
                If clear Then
                    Scheduler.Global_Utils.DV_Request(DeviceList_Request.DeleteAll, "")
                    EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
                End If
                If Not Directory.Exists(folderName) Then ' try create dir
                    Try
                        Directory.CreateDirectory(folderName)
                    Catch ex As Exception
                    End Try
                End If

            End If
            ' A name with no "/" or "\" is treated as relative to gExePath\Data. For example,
            ' "Main.json" becomes gExePath\Data\Main.json, while "D:\cfg\Main.json" is used as
            ' given.
            If Not (folderName.Contains("/") Or folderName.Contains("\")) Then
                folderName = Global_Utils.FixPath(gExePath & "\Data\" & folderName)
            End If

            ' The backup runs before anything is read or overwritten, so the upgrade copy holds
            ' the files as they were on disk.
            BackupConfigForUpdate(folderName)

            ' File.Exists is False for a directory, so a JSON folder always takes the Else branch
            ' below.
            If File.Exists(folderName) Then 'we want to run from a single database file (.HSD or .JSON)

                ' The extension check uses upper case, so ".hsd" and ".HSD" both match. Any other
                ' existing file is reported as unknown and nothing is loaded.
                If Path.GetExtension(folderName).ToUpper = ".HSD" Then

                    If ImportHSD(folderName) Then
                        'this will overwrite config file - preserve existing options
                        Global_Utils.WriteMon("Info", $"HSD file {folderName} has been imported successfully", "", 0, "HomeSeer", 0, True, 0, 0)

                        ' The new JSON folder takes its base name from gConfigFilename, not from
                        ' the imported file. For example, with gConfigFilename "House.hsd" it
                        ' becomes gExePath\Data\House.json.
                        gConfigFilename = Global_Utils.FixPath($"{gExePath}\Data\{Path.GetFileNameWithoutExtension(gConfigFilename)}.json")
                        If Not Directory.Exists(gConfigFilename) Then
                            Try
                                Directory.CreateDirectory(gConfigFilename)
                                ' Only the folder name is stored in the settings. The next
                                ' LoadConfig roots it under Data again through the no-separator
                                ' rule above.
                                Scheduler.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                            Catch ex As Exception
                                WriteMon("Error", "Unable to create directory for configuration data: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                ' This early return skips the category load, the device priority
                                ' pass and the dashboard rebuild that the normal path performs.
                                Return False
                            End Try
                        Else
                            Scheduler.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                        End If

                        Dim filename As String = Path.GetFileName(gConfigFilename)
                        ' Only the last path segment is stored; the getter places it back under
                        ' Data.
                        DbFolderPath = Path.GetFileName(gConfigFilename)

                        ' The import itself writes no JSON. Queuing DBSaveEverything makes the
                        ' save thread write all five files into the new folder on its next cycle.
                        QueueTask(DBDoWhat.DBSaveEverything)
                        loaded = True
                    Else
                        WriteMon("Error", "Unable to import HSD database file, see log for errors. File: " & folderName, "", 0, "HomeSeer", 0, True, 0, 0)

                        loaded = False
                    End If

                Else 'unknown file type
                    WriteMon("Error", "Unable to load configuration data, unknown file: " & gConfigFilename, "", 0, "HomeSeer", 0, True, 0, 0)
                    loaded = False
                End If
                Global_Vars2.gCategories.LoadCategories()
                gAutomationEnginePaused = False

            Else ' the folder isn't an actual file, assume we want this to be a json folder - will be created if it doesn't exist

                ' A .HSD path that does not exist reaches this branch. Nothing is imported or
                ' loaded; the configuration is only redirected to the JSON folder, and loaded is
                ' still reported as True.
                If Path.GetExtension(folderName).ToUpper = ".HSD" Then
                    gConfigFilename = Global_Utils.FixPath($"{gExePath}\Data\{Path.GetFileNameWithoutExtension(gConfigFilename)}.json")
                    If Not Directory.Exists(gConfigFilename) Then
                        Try
                            Directory.CreateDirectory(gConfigFilename)
                            Scheduler.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                        Catch ex As Exception
                            WriteMon("Error", "Unable to create directory for configuration data: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            Return False
                        End Try
                    Else
                        Scheduler.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                    End If

                    Dim filename As String = Path.GetFileName(gConfigFilename)
                    DbFolderPath = Path.GetFileName(gConfigFilename)
                    loaded = True
                Else
                    ' Only the last segment is passed on, and LoadConfig_JSON roots it under Data.
                    ' For example, "D:\cfg\Main.json" is loaded from gExePath\Data\Main.json.
                    folderName = Path.GetFileName(folderName)
                    loaded = LoadConfig_JSON(folderName.Trim)
                End If
            End If
            ' Runs on every path that reaches here, including a failed load, so categories always
            ' reflect the current collections.
            Global_Vars2.gCategories.LoadCategories()

            Dim item As DictionaryEntry
            ' Each device now in DeviceListSL gets its priority initialised, whether it came from
            ' JSON, from an HSD import or was already present.
            For Each item In DeviceListSL
                Dim srDev As DeviceClass = CType(item.Value, DeviceClass)
                srDev.CheckInitDevicePriority
            Next

            ' The dashboard manager is replaced on each load and is given the id of every user in
            ' UserList.
            Dim activeUserIds As New List(Of Integer)
            For Each item In UserList
                Dim srUser As Users = CType(item.Value, Users)
                activeUserIds.Add(srUser.id)
            Next

            gDashboardManager = New DashboardManager(hsiface, activeUserIds)

            gAutomationEnginePaused = False

            ' During start-up the device-in-events cache is not flagged. On a reload after
            ' start-up it is marked for rebuild, because the events were replaced.
            If Not Scheduler.Global_Vars.gStartingUp Then 'need to recreate the cache
                Global_UtilsVALBEDEX.functions.DeviceInEventsCacheNeedsRebuild = True
            End If

            Return loaded
        End Function

        Public Function ImportHSD(filename As String) As Boolean
            'returns  true on success

            Try
                ' Returns True only when the HSD loader reports success. Otherwise the function
                ' reaches its end and returns the default False; thrown errors are logged and also
                ' give False.
                Dim UPG As New AlvoTra.AlvoTrabaseOld
                If UPG.LoadConfig(filename) Then
                    Return True

                End If
            Catch ex As Exception
                WriteMon("Error", $"Error while importing HSD file {filename} : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Function

        ''' <summary>
        ''' Each of the five files is read in its own Try, so a failure in one section is swallowed
        ''' and the remaining sections still load. The function returns True whatever happened.
        ''' </summary>
        Private Function LoadConfig_JSON(folderName As String) As Boolean

            ' Must come first, because every Get*File call below defaults to DbFolderPath.
            DbFolderPath = folderName

            Try
                ' The global device list is replaced before reading. If both the main file and the
                ' .bak fail, no devices are loaded.
                DeviceListSync = New SortedList
                DeviceListSL = SortedList.Synchronized(DeviceListSync)

                ' ReadDevicesFromFile returns Nothing for a missing file or a parse error, and
                ' either of these triggers the .bak attempt.
                Dim devices As SortedList(Of String, DeviceClass) = ReadDevicesFromFile(False, GetDeviceFile)

                If devices Is Nothing Then
                    WriteMon(ELogType.Warning, "HomeSeer", "Unable to load devices config file, trying backup")
                    devices = ReadDevicesFromFile(True, GetDeviceFile)
                End If

                If devices IsNot Nothing Then
                    'events loaded from file, now sync
                    SyncLock DeviceListSL
                        ' The source list has unique keys, so Add cannot meet a duplicate key in
                        ' the freshly created list.
                        For Each srDevPair In devices
                            DeviceListSL.Add(srDevPair.Key, srDevPair.Value)
                        Next
                    End SyncLock

                    WriteMon(ELogType.Info, "HomeSeer", "Loaded " & DeviceListSL.Count.ToString & " Devices.")
                End If

            Catch ex As Exception

            End Try

            ' All events are removed before groups and events are read. If events.json cannot be
            ' read, the engine is left with no events.
            EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()

            Try
                ' Groups are set before events are added, so events can find their groups when
                ' they are added.
                Dim eventGroups As List(Of EventGroup) = ReadEventGroupsFromFile(False, GetEventGroupFile)
                If eventGroups Is Nothing Then
                    WriteMon(ELogType.Warning, "HomeSeer", "Unable to load event groups config file, trying backup")
                    eventGroups = ReadEventGroupsFromFile(True, GetEventGroupFile)
                End If
                If eventGroups IsNot Nothing Then
                    'events loaded from file, now sync
                    EventManager.DBSetGroups(eventGroups.ToArray)
                End If
            Catch ex As Exception

            End Try


            Try
                ' There is no .bak attempt for events here. ReadEventsFromFile uses its own
                ' ".last" copy instead.
                Dim events As List(Of EventClass) = ReadEventsFromFile(GetEventFile)
                If events IsNot Nothing Then
                    For Each srEvent As EventClass In events
                        EventManager.AddEvent(srEvent, False)
                    Next
                    WriteMon(ELogType.Info, "HomeSeer", "Loaded " & events.Count.ToString & " Events.")
                End If
            Catch ex As Exception

            End Try

            Try
                ' Same main-then-.bak pattern as devices, but the fallback is not logged.
                Dim counters As List(Of clsCOUNTER) = ReadCountersFromFile(False, GetCounterFile)

                If counters Is Nothing Then
                    counters = ReadCountersFromFile(True, GetCounterFile)
                End If
                If counters IsNot Nothing Then
                    'events loaded from file, now sync
                    EventManager.DBSetCounters(counters.ToArray())
                    WriteMon(ELogType.Info, "HomeSeer", "Loaded " & counters.Count.ToString & " Counters.")
                End If
            Catch ex As Exception

            End Try

            Try
                Dim timers As List(Of clsTIMER) = ReadTimersFromFile(False, GetTimerFile)

                If timers Is Nothing Then
                    timers = ReadTimersFromFile(True, GetTimerFile)
                End If
                If timers IsNot Nothing Then
                    'events loaded from file, now sync
                    EventManager.DBSetTimers(timers.ToArray())
                    WriteMon(ELogType.Info, "HomeSeer", "Loaded " & timers.Count.ToString & " Timers.")
                End If
            Catch ex As Exception

            End Try

            Return True
        End Function

        Friend Sub SaveItemThreadInit(ByRef databaseThread As Thread)
            ' ByRef lets the caller's thread variable receive the new thread object.
            Dim startThread As Boolean = False

            ' Start database save thread
            If databaseThread Is Nothing Then
                startThread = True
            Else
                ' A thread is started only when there is none or the previous one has ended, so
                ' repeated calls do not run two save threads.
                If Not databaseThread.IsAlive Then
                    startThread = True
                End If
            End If

            If startThread Then
                databaseThread = New Thread(AddressOf SaveItemThreadProc)
                ' The thread name includes the start time to the ten-thousandth of a second, so
                ' restarts can be told apart.
                databaseThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Save Items"
                databaseThread.Start()
            End If

        End Sub

        Friend Sub StopSaveItemThread(ByRef databaseThread As Thread)

            ' Nothing to wait for if the thread never started or has already ended.
            If databaseThread Is Nothing OrElse Not databaseThread.IsAlive Then
                Return
            End If
            If _dataEventTasks Is Nothing Then Return

            Dim sWatch As New Stopwatch
            sWatch.Start()
            ' Waits until the save thread has flushed its queue and set ShutDown. The thread sets
            ' that flag only after gInShutDown is true, so callers must raise gInShutDown first.
            ' DoEvents keeps the message loop running during the wait.
            Do
                Application.DoEvents()
                Thread.Sleep(100)
            Loop Until ShutDown

            sWatch.Stop() ' allow any saveitem actions to happen

            ' If the thread is still alive after flagging shutdown, it is aborted.
            ' SaveItemThreadProc catches ThreadAbortException quietly, and any failure of Abort
            ' itself is ignored here.
            If databaseThread IsNot Nothing AndAlso databaseThread.IsAlive Then
                Try
                    databaseThread.Abort()
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Immediately queues a device save operation and adds the device to the list of changed devices.  If the device
        ''' already exists in the changed device list, no action is taken. 
        ''' If too many save requests are made, devices may need to be resaved in the future based
        ''' on the number of changed devices saved.
        ''' </summary>
        ''' <param name="whatToDo"></param>
        ''' <param name="device"></param>
        Friend Sub QueueDeviceSave(whatToDo As DBDoWhat, device As DeviceClass)
            ' All three accepted kinds collapse to DBUpdateDevices in AddSaveToQueue. Repeated
            ' requests for the same HSRef keep the first DeviceClass instance. device must not be
            ' Nothing, because its HSRef is read.
            Select Case whatToDo
                Case DBDoWhat.DBUpdateDevices, DBDoWhat.DBSaveItem, DBDoWhat.DBUpdateItem
                    AddSaveToQueue(whatToDo)
                    If Not _updatedDevices.ContainsKey(device.HSRef) Then _updatedDevices.Add(device.HSRef, device)

                Case Else
                    ' DeleteDevice is mapped by AddSaveToQueue but is rejected here. It can only
                    ' be queued through QueueTask.
                    Throw New Exception($"Cannot execute requested action {whatToDo} because it does not effect devices.")
            End Select
        End Sub

        Friend Sub QueueTask(whatToDo As DBDoWhat)
            ' No validation, so kinds that the specific Queue* methods reject, such as
            ' DBSaveEverything, are queued through this method.
            AddSaveToQueue(whatToDo)
        End Sub

        ''' <summary>
        ''' Immediately queues a trig file save.  If too many save requests are made, triggers may need
        ''' to be resaved in the future based on the number changed.
        ''' </summary>
        ''' <param name="whatToDo"></param>
        Friend Sub QueueEventSave(whatToDo As DBDoWhat, evref As Integer)

            ' The single-event cache is refreshed before the action is validated. An invalid
            ' action therefore still updates the cache and then throws, and ForceImmediateSave is
            ' left unchanged.
            If evref <> 0 Then Global_UtilsVALBEDEX.functions.UpdateSingleEventCacheItem(evref)

            Select Case whatToDo
                Case DBDoWhat.DBUpdateEvents, DBDoWhat.DBDeleteItem, DBDoWhat.DBdeleteAllItems, DBDoWhat.DBUpdateTimes, DBDoWhat.DBUpdateEventGroup, DBDoWhat.DBDeleteEventGroup
                    AddSaveToQueue(whatToDo)

                Case Else
                    Throw New Exception($"Cannot execute requested action {whatToDo} because it does not effect events.")
            End Select

            ' Event changes are not held for the five-minute wait: this ends the save thread's
            ' wait within about a second.
            ForceImmediateSave = True
        End Sub

        ''' <summary>
        ''' Immediately queues a counter save request
        ''' </summary>
        ''' <param name="whatToDo"></param>
        ''' <remarks></remarks>
        Friend Sub QueueCounterSave(whatToDo As DBDoWhat)
            ' Counter kinds are not remapped in AddSaveToQueue, so a reset and an update can both
            ' sit in the queue. Both lead to the same counters write.
            Select Case whatToDo
                Case DBDoWhat.DBResetCounters, DBDoWhat.DBUpdateCounters
                    AddSaveToQueue(whatToDo)

                Case Else
                    Throw New Exception($"Cannot execute requested action {whatToDo} because it does not effect counters.")
            End Select
        End Sub

        Friend Sub QueueTimerSave(whatToDo As DBDoWhat)
            ' Like counters, the two timer kinds stay distinct in the queue, and both lead to a
            ' timers write.
            Select Case whatToDo
                Case DBDoWhat.DBResetTimer, DBDoWhat.DBUpdateTimers
                    AddSaveToQueue(whatToDo)

                Case Else
                    Throw New Exception($"Cannot execute requested action {whatToDo} because it does not effect timers.")
            End Select
        End Sub

        ''' <summary>
        ''' Collapses related kinds into one write task. For example, DBDeleteEventGroup followed by
        ''' DBUpdateTimes both become DBUpdateEvents and are queued only once. Kinds not listed,
        ''' such as counters, timers and DBSaveEverything, are queued unchanged.
        ''' </summary>
        Private Sub AddSaveToQueue(whatToDo As DBDoWhat)
            Select Case whatToDo
                Case DBDoWhat.DBUpdateEvents, DBDoWhat.DBDeleteItem, DBDoWhat.DBdeleteAllItems, DBDoWhat.DBUpdateTimes, DBDoWhat.DBUpdateEventGroup, DBDoWhat.DBDeleteEventGroup
                    whatToDo = DBDoWhat.DBUpdateEvents
                Case DBDoWhat.DBUpdateDevices, DBDoWhat.DBSaveItem, DBDoWhat.DBUpdateItem, DBDoWhat.DeleteDevice
                    whatToDo = DBDoWhat.DBUpdateDevices
            End Select

            SyncLock _dataEventTasks
                ' Contains makes the queue a set of pending write kinds, so a burst of changes
                ' produces one write per file kind.
                If Not _dataEventTasks.Contains(whatToDo) Then
                    _dataEventTasks.Enqueue(whatToDo)
                End If
            End SyncLock
        End Sub

        Private Sub SaveItemThreadProc()
            Dim sWatch As New Stopwatch
            Dim dbResult As Boolean = False
            Dim currentDbAction As DBDoWhat
            ' The first snapshot does not clear _dataEventTasks, so these kinds are copied again,
            ' and then cleared, after the first wait.
            Dim unprocessedItems As Queue(Of DBDoWhat) = New Queue(Of DBDoWhat)(_dataEventTasks)

            Try
                Do ' main work loop for this procedure, deque events until empty, wait 5 minutes until saving devices, events and/or counters

                    'run this regardless
                    If gPauseSystem Then
                        System.Threading.Thread.Sleep(5000)
                        Continue Do
                    End If

                    ' Each pass of the outer loop processes one task. While tasks remain, the wait
                    ' block below is skipped and the loop continues immediately.
                    If unprocessedItems.Count > 0 Then 'Dequeue and process db events
                        Try
                            currentDbAction = unprocessedItems.Dequeue
                            dbResult = True
                            Select Case currentDbAction
                                Case DBDoWhat.DBUpdateDevices
                                    dbResult = WriteDevicesToFile()
                                Case DBDoWhat.DBUpdateEvents
                                    ' Uses And, not AndAlso, so the event groups file is written
                                    ' even when the events write fails; the result is False if
                                    ' either fails.
                                    dbResult = WriteEventsToFile(gInShutDown) And WriteEventGroupsToFile(gInShutDown)
                                Case DBDoWhat.DBUpdateCounters, DBDoWhat.DBResetCounters
                                    dbResult = WriteCountersToFile()
                                Case DBDoWhat.DBResetTimer, DBDoWhat.DBUpdateTimers
                                    dbResult = WriteTimersToFile()
                                Case DBDoWhat.DBSaveEverything
                                    dbResult = SaveEverything()
                                ' DBSaveItem and DBDeleteItem are remapped by AddSaveToQueue
                                ' before they are queued, so they do not normally arrive here. If
                                ' they did, dbResult would stay True with no write.
                                Case DBDoWhat.DBSaveItem
                                    'save individual device or event
                                Case DBDoWhat.DBDeleteItem
                                    'delete individual device or event

                            End Select

                            If Not dbResult Then
                                WriteMon("Error", "Unknown error while saving database", "", 0, "HomeSeer", 0, True, 0, 0)
                            End If
                        Catch ex As Exception
                            WriteMon("Error", "Saving database: " & ex.Message & " Task: " & currentDbAction.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try

                    ElseIf gInShutDown Then ' no saves queued, and shutting down, so we are done
                        ShutDown = True
                        Return
                    End If

                    ' no work, so clean up, reset and wait up to 5 minutes (if not busy) to check for new write tasks
                    If unprocessedItems.Count <= 0 Then
                        If sWatch Is Nothing Then sWatch = New Stopwatch
                        sWatch.Reset()
                        sWatch.Start()
                        ' Starting at 10 means the first sleep raises the counter to 11, so the
                        ' device check runs after the first second and then once every ten
                        ' seconds.
                        Dim checkDevices As Integer = 10

                        Do
                            If gInShutDown Then Exit Do
                            ' The wait ends after 300000 ms (five minutes), on ForceImmediateSave,
                            ' or as soon as shutdown is flagged.
                            If sWatch.ElapsedMilliseconds > 300000 Or ForceImmediateSave Then
                                sWatch.Stop()
                                ForceImmediateSave = False
                                Exit Do
                            Else
                                System.Threading.Thread.Sleep(1000)
                                checkDevices += 1
                                If checkDevices >= 10 Then
                                    checkDevices = 0
                                    Try
                                        If _updatedDevices IsNot Nothing Then
                                            If _updatedDevices.Count > 0 Then
                                                ' changed device times are accessed on a different thread than HS, so grabbing a list of effected devices
                                                ' initializes a new base dictionary to catch changes
                                                Dim unprocessedDevices As Dictionary(Of Integer, DeviceClass) = New Dictionary(Of Integer, DeviceClass)(_updatedDevices)
                                                _updatedDevices = New Dictionary(Of Integer, DeviceClass)
                                                For Each updatedDevice In unprocessedDevices
                                                    Dim srDev As DeviceClass
                                                    Dim devPropName As String
                                                    Try
                                                        ' Device list keys are "K" followed by the
                                                        ' reference. For example, ref 42 is looked up as
                                                        ' "K42".
                                                        If DeviceListSL.ContainsKey($"K{updatedDevice.Key}") Then
                                                            srDev = CType(DeviceListSL($"K{updatedDevice.Key.ToString}"), DeviceClass)
                                                            If srDev IsNot Nothing Then
                                                                If srDev.ChangedSetting_Count > 0 Then
                                                                    ' Only devices whose last setting change is at least
                                                                    ' 2000 ms old are processed. A device changed more
                                                                    ' recently is skipped, and because the tracking
                                                                    ' dictionary was swapped, it stays untracked until
                                                                    ' it is queued again.
                                                                    If Now.Subtract(srDev.SettingChanged_Time).TotalMilliseconds > 1999 Then
                                                                        devPropName = srDev.ChangedSetting_Process
                                                                        DeviceSettingChanged(srDev, devPropName)
                                                                    End If

                                                                End If
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        WriteMon("Error", $"Error while sending device update event for ref {updatedDevice.Key} : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                                                    End Try
                                                Next
                                            End If
                                        End If
                                    Catch ex As Exception
                                        WriteMon("Error", $"Error while sending device update events : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                                        fDEBUG_DATABASE("Exception in DeviceSettingChanged of SaveItemThreadProc: " & ex.Message)
                                    End Try
                                End If
                            End If
                        Loop

                        ' The snapshot and the clear happen under the same lock, so a task queued
                        ' in between cannot be lost.
                        SyncLock _dataEventTasks
                            unprocessedItems = New Queue(Of DBDoWhat)(_dataEventTasks)
                            _dataEventTasks.Clear()
                        End SyncLock
                        ' After each wait outside shutdown, DoDBConfigItem is called with the
                        ' counter reset and timer reset kinds, against the current config file
                        ' name.
                        If Not gInShutDown Then ' do not reset these when shutting down (events may trigger on this!)
                            DoDBConfigItem(DBDoWhat.DBResetCounters, gConfigFilename, 0)
                            DoDBConfigItem(DBDoWhat.DBResetTimer, gConfigFilename, 0)
                        End If


                    End If
                Loop
            Catch ex As ThreadAbortException
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in SaveItemThreadProc: " & ex.Message)
                WriteMon("Error", "The database save item thread has experienced an exception and is shut down - it may be necessary to restart the program: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Checks to make sure all necessary Db files are present.  If missing, creates the empty file necessary to start the engine.
        ''' </summary>
        ''' <param name="dbPath">The full path to the db directory</param>
        ''' <returns>True if integrity guaranteed.</returns>
        Private Function CheckDatabaseIntegrity(dbPath As String) As Boolean

            ' Returns True for any path, so callers that check integrity always pass this step.
            Return True
        End Function

        Private Function InitializeNewDbFiles() As Boolean

        End Function

        ''' <summary>
        ''' Creates the Data directory of it does not exist already
        ''' </summary>
        ''' <param name="folderName">The full path to the Data folder.</param>
        ''' <returns>True if the folder exists after running the function, false on error.</returns>
        Private Function CreateDataDirIfNotExist(folderName As String) As Boolean
            Try
                Directory.CreateDirectory(folderName)
                Return Directory.Exists(folderName)
            Catch ex As Exception
                WriteMon("Error", $"Error while creating database directory : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try
        End Function

        Private Function SaveEverything() As Boolean
            ' Writes all five files in sequence and ignores their individual results, so this
            ' returns True even when a write failed. Events and groups are written without the
            ' shutdown clean-up.
            WriteDevicesToFile()
            WriteEventsToFile(False)
            WriteEventGroupsToFile(False)
            WriteCountersToFile()
            WriteTimersToFile()
            Return True
        End Function

        ''' <summary>
        ''' Check if database exists with the correct structure - returns false if there are problems
        ''' </summary>
        ''' <param name="folderName"></param>
        ''' <param name="checkIntegrity">Option to verify the database is structured correctly.</param>
        ''' <returns></returns>
        Friend Function CheckCreateDb(folderName As String, Optional checkIntegrity As Boolean = False) As Boolean

            ' The null-conditional trim makes a Nothing folder name return False below instead of
            ' throwing.
            Dim dbName As String = folderName?.Trim

            ' Confirm that the path provided is valid
            If String.IsNullOrEmpty(dbName) Then
                Return False
            End If

            Try
                ' This path is gExePath plus the name, without the Data folder that DbFolderPath
                ' uses.
                Dim dbFullPath As String = FixPath($"{gExePath}\{dbName}")
                ' AndAlso short-circuits: directory creation is attempted only when checkIntegrity
                ' is set and the integrity check fails. With CheckDatabaseIntegrity returning
                ' True, the method always goes on to store the name.
                If checkIntegrity AndAlso (Not CheckDatabaseIntegrity(dbFullPath)) AndAlso
                        (Not CreateDataDirIfNotExist(dbFullPath)) Then
                    Return False
                End If
                ' we made it through - update our value
                DbFolderPath = dbName
                Return True
            Catch ex As Exception
                fDEBUG_DATABASE("Exception in Check_Create_DB: " & ex.Message)
                Return False
            End Try

        End Function

        Private Function BackupDb(dbFullPath As String, appendText As String) As Boolean
            Try
                ' Backup the current save dir if it exists 
                If Not Directory.Exists(dbFullPath) Then Return True
                Dim parentDir As DirectoryInfo = Directory.GetParent(dbFullPath)
                File.Move(dbFullPath, "")
                Return True

            Catch ex As Exception
                fDEBUG_DATABASE($"Exception backing up database: {ex.Message}")
            End Try

            Return False
        End Function

#Region "Device Database Methods"

        Private Function GetDeviceFile(Optional folderName As String = Nothing) As String
            ' Without an argument the current database folder is used. For example,
            ' gExePath\Data\Default.json gives gExePath\Data\Default.json\devices.json.
            If folderName Is Nothing Then folderName = DbFolderPath
            Return Global_Utils.FixPath($"{folderName}\{DeviceFileName}")
        End Function

        Private Function WriteDevicesToFile() As Boolean
            Dim deviceList As SortedList(Of String, JsonDevice) = New SortedList(Of String, JsonDevice)
            ' Saves what the device enumerator from hsiface returns, not DeviceListSL. Keys use
            ' the same "K" plus reference form as the load path.
            Dim srDeviceEnum As clsDeviceEnumeration = hsiface.GetDeviceEnumerator
            Do While Not srDeviceEnum.Finished
                Dim srDev As DeviceClass = srDeviceEnum.GetNext
                ' SortedList.Add throws on a repeated reference. That exception is not caught in
                ' this method and reaches the save thread's per-task handler.
                deviceList.Add($"K{srDev.HSRef.ToString}", New JsonDevice(srDev))
            Loop

            Return WriteDevicesToFile(deviceList)
        End Function

        Private Function WriteDevicesToFile(devices As SortedList(Of String, JsonDevice)) As Boolean
            Try

                ' An empty list is treated as success and leaves the existing devices.json
                ' untouched.
                If devices Is Nothing OrElse devices.Count = 0 Then Return True
                If gInShutDown Then
                    WriteMon(ELogType.Info, "HomeSeer", "Saving " & devices.Count.ToString & " devices...")
                End If
                Dim json As String = SerializeToJsonObject(devices)
                ' An empty string means serialization failed (already logged). It is also reported
                ' as success, without touching any file.
                If json = "" Then
                    Return True
                End If
                Dim tempFileName As String = GetDeviceFile() & ".temp"
                ' Writing to a temp file first means a failed or partial write never replaces the
                ' current devices.json.
                WriteAllTextWithWriteThrough(tempFileName, json)

                'now read it back and make sure it was saved properly
                Dim tempDevices As SortedList(Of String, DeviceClass) = ReadDevicesFromFile(False, tempFileName)
                ' On a mismatch the temp file is left behind and devices.json and its .bak keep
                ' their old contents.
                If devices.Count <> tempDevices.Count Then Return False

                'now rotate between main file and backup
                Dim backupFileName As String = GetDeviceFile() & ".bak"
                Try
                    ' Rotation: the old .bak is dropped and the current file becomes the new .bak,
                    ' so the previous good save remains for ReadDevicesFromFile(True, ...). Errors
                    ' are ignored because on a first save there may be no file to delete or move.
                    File.Delete(backupFileName)
                Catch ex As Exception
                End Try
                Try
                    File.Move(GetDeviceFile(), backupFileName)
                Catch ex As Exception
                End Try
                ' File.Move fails if the destination exists. The main file was just moved away,
                ' and any remaining failure is caught and logged below.
                File.Move(tempFileName, GetDeviceFile)
                Return True

            Catch ex As Exception
                WriteMon("Error", $"Error while writing devices.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shared by loading and by write verification. It returns Nothing for a missing file or a
        ''' read or parse error, and otherwise converts each JsonDevice to a DeviceClass under its
        ''' original key.
        ''' </summary>
        Private Function ReadDevicesFromFile(UseBackup As Boolean, devices_file As String) As SortedList(Of String, DeviceClass)
            Dim deviceFileName As String
            If UseBackup Then
                ' The fallback reads the ".bak" file that the write rotation produces.
                deviceFileName = devices_file & ".bak"
            Else
                deviceFileName = devices_file
            End If
            If File.Exists(deviceFileName) = False Then
                Return Nothing
            End If
            Try

                Dim devices_out As SortedList(Of String, DeviceClass) = New SortedList(Of String, DeviceClass)
                Dim json As String = File.ReadAllText(deviceFileName)
                Dim JSONDevices As SortedList(Of String, JsonDevice) = DeserializeFromJsonString(Of SortedList(Of String, JsonDevice))(json)

                For Each jsonDevice As KeyValuePair(Of String, JsonDevice) In JSONDevices
                    ' Keys are copied unchanged, so the "K" plus reference form is kept in memory.
                    devices_out.Add(jsonDevice.Key, jsonDevice.Value.GetDeviceClass)
                Next

                Return devices_out
            Catch ex As Exception
                WriteMon("Error", $"Error while reading devices.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        End Function

#End Region

#Region "Events Database Methods"

        Private Function GetEventFile(Optional folderName As String = Nothing) As String
            ' Same defaulting as GetDeviceFile, giving the folder path plus events.json.
            If folderName Is Nothing Then folderName = DbFolderPath
            Return Global_Utils.FixPath($"{folderName}\{EventFileName}")
        End Function

        Private Function GetEventGroupFile(Optional folderName As String = Nothing) As String
            ' Same defaulting, giving the folder path plus eventgroups.json.
            If folderName Is Nothing Then folderName = DbFolderPath
            Return Global_Utils.FixPath($"{folderName}\{EventGroupFileName}")
        End Function

        Private Function WriteEventsToFile(Optional inShutdown As Boolean = False) As Boolean
            ' The new List copies references only, so the shutdown clean-up below changes the live
            ' EventClass objects, not copies.
            Dim eventList As List(Of EventClass) = New List(Of EventClass)(EventManager.GetEvents("All Groups", "All Types"))
            If inShutdown Then
                For Each srEvent As EventClass In eventList
                    ' On shutdown, run-state and transient trigger and action flags are cleared,
                    ' so a restart does not load events that look mid-run.
                    srEvent.Misc_Clear(evMISC.IsRunning)
                    'remove extra triggers
                    If srEvent.Triggers IsNot Nothing Then
                        ' An event with no triggers gets one manual trigger in group 0, the same
                        ' rule ReadEventsFromFile applies on load.
                        If srEvent.Triggers.Count = 0 Then
                            Dim srTrgMNL As New EvTrig_MANUAL
                            srTrgMNL.evRef = srEvent.evRef
                            srTrgMNL.TriggerGroupID = 0
                            srEvent.Triggers.Add(srTrgMNL, 0)
                        Else
                            For Each srTrg As EvTrig_BASE In srEvent.Triggers.GetAll
                                If srTrg IsNot Nothing Then
                                    srTrg.Misc_Clear(evTrigMISC.TriggerActionOpen)
                                    srTrg.Misc_Clear(evTrigMISC.TriggerIfReference)
                                End If
                            Next
                        End If
                    Else
                        srEvent.Triggers = New clsTriggersInEvent(srEvent.evRef)
                        Dim srTrgMNL As New EvTrig_MANUAL
                        srTrgMNL.evRef = srEvent.evRef
                        srTrgMNL.TriggerGroupID = 0
                        srEvent.Triggers.Add(srTrgMNL, 0)
                    End If

                    For Each srAction As EvAct_BASE In srEvent.GetEventActions
                        If srAction IsNot Nothing Then
                            srAction.Misc_Clear(evActMISC.Repeat_Delay_Satisfied)
                            srAction.Misc_Clear(evActMISC.Autosave)
                        End If
                    Next

                    For Each srCondition As EvTrig_BASE In srEvent.GetAllActionConditions
                        If srCondition IsNot Nothing Then
                            srCondition.Misc_Clear(evTrigMISC.TriggerActionOpen)
                            srCondition.Misc_Clear(evTrigMISC.TriggerIfReference)
                        End If
                    Next

                Next

            End If
            Return WriteEventsToFile(eventList)
        End Function

        ''' <summary>
        ''' Nothing counts as success. An empty list is never written, so an empty event set cannot
        ''' overwrite an existing events.json.
        ''' </summary>
        Private Function WriteEventsToFile(eventList As List(Of EventClass)) As Boolean
            If eventList Is Nothing Then Return True

            If eventList.Count = 0 Then
                WriteMon(ELogType.Warning, "HomeSeer", "Event list is empty, not saving an empty event list")
                Return True
            End If


            SyncLock EventWriteLock
                Try

                    If gInShutDown Then
                        WriteMon(ELogType.Info, "HomeSeer", "Saving " & eventList.Count.ToString & " events...")
                    End If

                    Dim eventFile As String = GetEventFile()
                    Dim tempFileName As String = eventFile & ".temp"
                    ' With a filename, SerializeToJsonObject streams straight into the temp file
                    ' and returns "", so the returned string is not used. The check below reads
                    ' the file itself.
                    Dim json As String = SerializeToJsonObject(eventList, tempFileName)

                    'now read it back and make sure it was saved properly
                    Dim tempEvents As List(Of EventClass) = DeserializeFromJsonString(Of List(Of EventClass))(File.ReadAllText(tempFileName))
                    ' On a failed check, events.json and its .bak keep their previous contents.
                    If tempEvents Is Nothing OrElse eventList.Count <> tempEvents.Count Then Return False

                    'now rotate between main file and backup
                    Dim backupFileName As String = eventFile & ".bak"
                    ' Same rotation as devices: the old .bak is dropped and the current file
                    ' becomes the .bak, with errors ignored when there is nothing to delete or
                    ' move.
                    Try
                        File.Delete(backupFileName)
                    Catch ex As Exception
                    End Try
                    Try
                        File.Move(eventFile, backupFileName)
                    Catch ex As Exception
                    End Try
                    ' The lock is still held here, so no other events save can reuse the temp file
                    ' before this move completes.
                    File.Move(tempFileName, eventFile)
                    Return True
                Catch ex As Exception
                    WriteMon("Error", $"Error while writing events.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Parses a caller-supplied JSON array of events without reading any file.
        ''' DeserializeFromJsonString already catches and logs its own errors, so a bad string
        ''' normally yields Nothing through that path.
        ''' </summary>
        Public Function ImportEventsFromHS3File(json As String) As List(Of EventClass)
            Try
                Return DeserializeFromJsonString(Of List(Of EventClass))(json)

            Catch ex As Exception
                WriteMon("Error", $"Error while reading events.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Uses a ".last" copy as its safety net instead of ".bak". The copy operations run outside
        ''' the Try, so IO errors from them reach the caller.
        ''' </summary>
        Private Function ReadEventsFromFile(event_file As String) As List(Of EventClass)

            Dim eventFile As String = event_file

            If File.Exists(eventFile) = False Then
                ' Without the main file, the ".last" copy is restored into its place; with neither
                ' present, nothing is loaded.
                If File.Exists(eventFile & ".last") = False Then
                    Return Nothing
                Else
                    WriteMon(ELogType.Warning, "HomeSeer", "Event json file missing, using latest.")
                    File.Copy(event_file & ".last", event_file)
                End If

            Else
                ' Each successful start refreshes ".last" (overwrite True) with the file about to
                ' be parsed.
                File.Copy(event_file, event_file & ".last", True)
            End If

            Try
                Dim eventList As List(Of EventClass) = New List(Of EventClass)
                Dim srEvent As EventClass = Nothing
                ' The array is read token by token, with one Deserialize call per object. A
                ' corrupt event is therefore logged and skipped instead of failing the whole file.
                ' TypeNameHandling.Auto matches the writer, so derived trigger and action types
                ' round-trip.
                Dim serializer As New JsonSerializer()
                serializer.TypeNameHandling = TypeNameHandling.Auto
                Using sr As New StreamReader(eventFile)
                    Using reader As New JsonTextReader(sr)
                        While reader.Read
                            ' The outer loop looks for the array start, and the inner loop
                            ' consumes objects until the matching EndArray. Other tokens between
                            ' objects are skipped.
                            If reader.TokenType = JsonToken.StartArray Then

                                'Loop through the rest of the events
                                Do While reader.Read

                                    'Have we reached the end 
                                    If reader.TokenType = JsonToken.EndArray Then
                                        Exit Do
                                    Else
                                        If reader.TokenType = JsonToken.StartObject Then
                                            Try
                                                ' Deserialize moves the reader past the end of this
                                                ' object, so the inner loop continues with the next
                                                ' element.
                                                srEvent = serializer.Deserialize(Of EventClass)(reader)
                                                'check filename for script events from earlier versions of HS Touch - cant save scripts with / or \ in the filename.
                                                Try
                                                    Dim allActions() As EvAct_BASE = srEvent.GetEventActions
                                                    For Each action As EvAct_BASE In allActions
                                                        If action IsNot Nothing Then
                                                            ' Script action values that contain a path are
                                                            ' reduced to the file name, and values starting with
                                                            ' "&" are left as they are. For example,
                                                            ' "scripts/lights.vb" becomes "lights.vb". Errors in
                                                            ' this fix-up are ignored, so the event is still
                                                            ' kept.
                                                            If action.Action_Type = ACTION_TYPE.EXECUTEPROG Then
                                                                Dim scriptOption As EvACT_SCRIPT = DirectCast(action, EvACT_SCRIPT)
                                                                If scriptOption.mvarScript IsNot Nothing AndAlso Not scriptOption.mvarScript.Trim.StartsWith("&") AndAlso (scriptOption.mvarScript.Contains("/") Or scriptOption.mvarScript.Contains("\")) Then
                                                                    'make sure we are working with just a filename here
                                                                    scriptOption.mvarScript = Path.GetFileName(scriptOption.mvarScript)
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                Catch ex As Exception

                                                End Try

                                            Catch ex As Exception
                                                WriteMon("Error", $"Error while reading event from events.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                                                srEvent = Nothing
                                            End Try

                                            If srEvent IsNot Nothing Then
                                                eventList.Add(srEvent)
                                            Else
                                                WriteMon("Error", $"An event could not be read from events.json, skipping...", "", 0, "HomeSeer", 0, True, 0, 0)
                                            End If
                                        End If
                                    End If
                                Loop
                            End If
                        End While
                    End Using
                End Using
                ' Every loaded event ends up with a trigger collection holding at least one
                ' trigger. Events with none get a manual trigger in group 0.
                For Each srEvent In eventList
                    If srEvent.Triggers IsNot Nothing Then
                        If srEvent.Triggers.Count = 0 Then
                            Dim srTrgMNL As New EvTrig_MANUAL
                            srTrgMNL.evRef = srEvent.evRef
                            srTrgMNL.TriggerGroupID = 0
                            srEvent.Triggers.Add(srTrgMNL, 0)
                        End If
                    Else
                        srEvent.Triggers = New clsTriggersInEvent(srEvent.evRef)
                        Dim srTrgMNL As New EvTrig_MANUAL
                        srTrgMNL.evRef = srEvent.evRef
                        srTrgMNL.TriggerGroupID = 0
                        srEvent.Triggers.Add(srTrgMNL, 0)
                    End If
                Next

                Return eventList
            Catch ex As Exception
                WriteMon("Error", $"Error while reading events.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try

        End Function

        Private Function WriteEventGroupsToFile(Optional inShutdown As Boolean = False) As Boolean
            ' Returns True without writing when the event manager has no group array.
            Dim groupList As EventGroup() = EventManager.DBGetGroups

            If groupList Is Nothing Then
                Return True
            End If
            Dim eventGroupList As List(Of EventGroup) = New List(Of EventGroup)(groupList)
            If inShutdown Then
                ' On shutdown, orphan groups are removed in the event manager and the transient
                ' condition and action flags of each group are cleared. The list was captured
                ' before the removal.
                EventManager?.RemoveOrphanGroups()
                'remove extra triggers from global conditions and trigger groups
                For Each egGroup As EventGroup In eventGroupList

                    ' Groups and their condition and action collections may be Nothing, so each
                    ' level is checked before its items are cleared.
                    If egGroup IsNot Nothing Then
                        If egGroup.GlobalConditions IsNot Nothing Then
                            For Each srTrg As EvTrig_BASE In egGroup.GlobalConditions.GetAll
                                If srTrg IsNot Nothing Then
                                    srTrg.Misc_Clear(evTrigMISC.TriggerIfReference)
                                    srTrg.Misc_Clear(evTrigMISC.TriggerActionOpen)
                                End If
                            Next
                        End If

                        If egGroup.GlobalActions IsNot Nothing Then
                            For Each srAct As EvAct_BASE In egGroup.GlobalActions.GetAll
                                If srAct IsNot Nothing Then
                                    srAct.Misc_Clear(evActMISC.Autosave)
                                    srAct.Misc_Clear(evActMISC.Repeat_Delay_Satisfied)
                                End If
                            Next
                        End If

                    End If

                Next

            End If
            Return WriteEventGroupsToFile(eventGroupList)
        End Function

        ''' <summary>
        ''' Same temp, verify and rotate sequence as the other writers. Unlike events, an empty
        ''' group list is written.
        ''' </summary>
        Private Function WriteEventGroupsToFile(eventGroupList As List(Of EventGroup)) As Boolean
            If eventGroupList Is Nothing Then Return True

            Try
                Dim json As String = SerializeToJsonObject(eventGroupList)
                If json = "" Then
                    Return True
                End If
                Dim tempFileName As String = GetEventGroupFile() & ".temp"
                WriteAllTextWithWriteThrough(tempFileName, json)

                'now read it back and make sure it was saved properly
                Dim tempEvents As List(Of EventGroup) = ReadEventGroupsFromFile(False, tempFileName)
                If eventGroupList.Count <> tempEvents.Count Then Return False

                'now rotate between main file and backup
                Dim backupFilename As String = GetEventGroupFile() & ".bak"
                ' Same rotation as the other writers: the old .bak is dropped and the current file
                ' becomes the .bak, with errors ignored when nothing is there.
                Try
                    File.Delete(backupFilename)
                Catch ex As Exception
                End Try
                Try
                    File.Move(GetEventGroupFile(), backupFilename)
                Catch ex As Exception
                End Try
                File.Move(tempFileName, GetEventGroupFile)
                Return True

            Catch ex As Exception
                WriteMon("Error", $"Error while writing eventgroups.bson : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Parses a caller-supplied JSON array of groups and returns Nothing on error. Errors are
        ''' only logged by DeserializeFromJsonString.
        ''' </summary>
        Public Function ImportEventGroupsFromHS3(json As String) As List(Of EventGroup)
            Try
                Dim eventGroupList As List(Of EventGroup) = DeserializeFromJsonString(Of List(Of EventGroup))(json)
                Return eventGroupList
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing for a missing file or a parse error, which makes LoadConfig_JSON try the
        ''' ".bak".
        ''' </summary>
        Private Function ReadEventGroupsFromFile(UseBackup As Boolean, groups_file As String) As List(Of EventGroup)
            Dim eventgroup_file As String
            If UseBackup Then
                eventgroup_file = groups_file & ".bak"
            Else
                eventgroup_file = groups_file
            End If

            If File.Exists(eventgroup_file) = False Then
                Return Nothing
            End If
            Try
                Dim json As String = File.ReadAllText(eventgroup_file)
                Dim eventGroupList As List(Of EventGroup) = DeserializeFromJsonString(Of List(Of EventGroup))(json)
                Return eventGroupList
            Catch ex As Exception
                WriteMon("Error", $"Error while reading eventgroups.bson : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        End Function

#End Region

#Region "Counter Database Methods"

        Private Function GetCounterFile(Optional folderName As String = Nothing) As String
            ' Same defaulting as the other path helpers, giving the folder path plus
            ' counters.json.
            If folderName Is Nothing Then folderName = DbFolderPath
            Return Global_Utils.FixPath($"{folderName}\{CounterFileName}")
        End Function

        Private Function WriteCountersToFile() As Boolean
            ' On shutdown the special triggers are checked before counters are captured, so the
            ' saved values follow that check.
            If gInShutDown AndAlso EventManager IsNot Nothing Then
                EventManager.CheckSpecialTriggers()
            End If
            If EventManager.GetCounters Is Nothing Then Return True
            ' Copies the counter collection into a list before serialising.
            Dim clist As List(Of clsCOUNTER) = New List(Of clsCOUNTER)(EventManager.GetCounters)
            Return WriteCountersToFile(clist)
        End Function

        ''' <summary>
        ''' Same temp, verify and rotate sequence. Nothing counts as success.
        ''' </summary>
        Private Function WriteCountersToFile(counters As List(Of clsCOUNTER)) As Boolean
            Try

                If counters Is Nothing Then Return True
                If gInShutDown Then
                    WriteMon(ELogType.Info, "HomeSeer", "Saving " & counters.Count.ToString & " counters...")
                End If
                Dim json As String = SerializeToJsonObject(counters)
                If json = "" Then
                    Return True
                End If
                ' The temp file is written first, then read back before any rotation.
                Dim tempFileName As String = GetCounterFile() & ".temp"
                WriteAllTextWithWriteThrough(tempFileName, json)

                'now read it back and make sure it was saved properly
                Dim tempCounters As List(Of clsCOUNTER) = ReadCountersFromFile(False, tempFileName)
                If counters.Count <> tempCounters.Count Then Return True

                'now rotate between main file and backup
                Dim backupFilename As String = GetCounterFile() & ".bak"
                ' Same rotation as devices, with errors ignored when there is no backup or main
                ' file yet.
                Try
                    File.Delete(backupFilename)
                Catch ex As Exception
                End Try
                Try
                    File.Move(GetCounterFile(), backupFilename)
                Catch ex As Exception
                End Try
                File.Move(tempFileName, GetCounterFile)
                Return True

            Catch ex As Exception
                WriteMon("Error", $"Error while writing counters.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing for a missing file or a parse error. The caller then tries the ".bak"
        ''' variant.
        ''' </summary>
        Private Function ReadCountersFromFile(UseBackup As Boolean, CountersFile As String) As List(Of clsCOUNTER)
            Dim counter_file As String
            If UseBackup Then
                counter_file = CountersFile & ".bak"
            Else
                counter_file = CountersFile
            End If

            If File.Exists(counter_file) = False Then
                Return Nothing
            End If
            Try
                Dim json As String = File.ReadAllText(counter_file)
                Dim counterList As List(Of clsCOUNTER) = DeserializeFromJsonString(Of List(Of clsCOUNTER))(json)
                Return counterList
            Catch ex As Exception
                WriteMon("Error", $"Error while reading counters.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        End Function

#End Region

#Region "Timer Database Methods"

        Private Function GetTimerFile(Optional folderName As String = Nothing) As String
            ' Same defaulting, giving the folder path plus timers.json.
            If folderName Is Nothing Then folderName = DbFolderPath
            Return Global_Utils.FixPath($"{folderName}\{TimerFileName}")
        End Function

        Private Function WriteTimersToFile() As Boolean
            ' As for counters, special triggers are checked on shutdown before timers are
            ' captured.
            If gInShutDown AndAlso EventManager IsNot Nothing Then
                EventManager.CheckSpecialTriggers()
            End If
            If EventManager.GetTimers Is Nothing Then Return True
            Dim clist As List(Of clsTIMER) = New List(Of clsTIMER)(EventManager.GetTimers)
            Return WriteTimersToFile(clist)
        End Function

        ''' <summary>
        ''' Same temp, verify and rotate sequence as counters. Nothing counts as success.
        ''' </summary>
        Private Function WriteTimersToFile(timers As List(Of clsTIMER)) As Boolean
            Try

                If timers Is Nothing Then Return True
                If gInShutDown Then
                    WriteMon(ELogType.Info, "HomeSeer", "Saving " & timers.Count.ToString & " timers...")
                End If
                Dim json As String = SerializeToJsonObject(timers)
                If json = "" Then
                    Return True
                End If
                Dim tempFileName As String = GetTimerFile() & ".temp"
                WriteAllTextWithWriteThrough(tempFileName, json)

                'now read it back and make sure it was saved properly
                Dim temptimers As List(Of clsTIMER) = ReadTimersFromFile(False, tempFileName)
                If timers.Count <> temptimers.Count Then Return True

                'now rotate between main file and backup
                Dim backupFilename As String = GetTimerFile() & ".bak"
                ' Same rotation, with delete and move errors ignored when the files are absent.
                Try
                    File.Delete(backupFilename)
                Catch ex As Exception
                End Try
                Try
                    File.Move(GetTimerFile(), backupFilename)
                Catch ex As Exception
                End Try
                File.Move(tempFileName, GetTimerFile)
                Return True

            Catch ex As Exception
                WriteMon("Error", $"Error while writing timers.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing for a missing file or a parse error, which makes the loader try the
        ''' ".bak".
        ''' </summary>
        Private Function ReadTimersFromFile(UseBackup As Boolean, timer_file As String) As List(Of clsTIMER)
            Dim timersFile As String
            If UseBackup Then
                timersFile = timer_file & ".bak"
            Else
                timersFile = timer_file
            End If

            If File.Exists(timersFile) = False Then
                Return Nothing
            End If
            Try
                Dim json As String = File.ReadAllText(timersFile)
                Dim timersList As List(Of clsTIMER) = DeserializeFromJsonString(Of List(Of clsTIMER))(json)
                Return timersList
            Catch ex As Exception
                WriteMon("Error", $"Error while reading timers.json : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        End Function

#End Region

#Region "New Json Methods"

        ''' <summary>
        ''' Has two modes. With a filename, it streams the JSON into that file (the StreamWriter
        ''' overwrites it) and returns "". Without one, it returns the JSON text. It returns "" on
        ''' Nothing input or on error, so callers cannot tell those cases apart from the string
        ''' alone.
        ''' </summary>
        Friend Function SerializeToJsonObject(Of TObjectType)(serializableObject As TObjectType, Optional filename As String = "") As String
            Try

                If serializableObject Is Nothing Then Return ""

                Dim json As String
                If filename <> "" Then
                    'This still doesn't trap other errors in the json handler which are NOT raised - grrr.
                    Dim serializer As New JsonSerializer()
                    ' TypeNameHandling.Auto adds a $type property wherever the runtime type
                    ' differs from the declared one. That is what lets derived trigger and action
                    ' objects deserialise to the right class with the matching reader setting.
                    serializer.TypeNameHandling = TypeNameHandling.Auto
                    Using sw As New StreamWriter($"{filename}")
                        Using writer As JsonWriter = New JsonTextWriter(sw)
                            serializer.Serialize(writer, serializableObject)
                            ' Flushing before the Using blocks close makes sure the whole document
                            ' reaches the file before the caller reads it back.
                            writer.Flush()
                        End Using
                    End Using
                    Return ""
                Else
                    Dim settings = New JsonSerializerSettings()
                    settings.TypeNameHandling = TypeNameHandling.Auto
                    json = JsonConvert.SerializeObject(serializableObject, settings)
                End If
                Return json
            Catch ex As Exception
                WriteMon("Error", $"Error while serializing object for database : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the type's default value (Nothing for these list types) for a Nothing string or
        ''' any deserialization error. It uses the same TypeNameHandling.Auto setting as the writer
        ''' so that $type entries are honoured.
        ''' </summary>
        Private Function DeserializeFromJsonString(Of TObjectType)(jsonString As String) As TObjectType
            Try

                If jsonString Is Nothing Then Return Nothing

                Dim settings = New JsonSerializerSettings()
                settings.TypeNameHandling = TypeNameHandling.Auto
                Return JsonConvert.DeserializeObject(Of TObjectType)(jsonString, settings)
            Catch ex As Exception
                WriteMon("Error", $"Error while deserializing object from database : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        End Function

#End Region

    End Class
End Namespace
