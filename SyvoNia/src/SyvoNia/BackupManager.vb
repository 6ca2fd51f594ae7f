Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports System.IO
Imports System.IO.Compression

Namespace SyvoNia

''' <summary>
''' Coordinates backup and restore through Shared fields, so each process has one backup status and
''' one restore status. Backups run on a worker thread started by BackupConfigStart, either on
''' demand or from CheckTimeToBackup. Restores are prepared on a worker thread started by
''' RestorePrep or RestorePrepCloud. Callers poll the Shared status and progress properties to
''' follow either job.
''' </summary>
Public Class BackupManager
    ''' <summary>
    ''' Process-wide status text that starts as "Ready". BackupConfigProc overwrites it with
    ''' "Running", "Completed OK", a not-enough-drive-space message, or "Failed with error: "
    ''' followed by the exception text.
    ''' </summary>
    Private Shared _backup_status As String = "Ready"
    'Property to identify the last status of a backup cycle
    Public Shared Property backup_status As String
        Get
            Return _backup_status
        End Get
        Set(ByVal value As String)
            _backup_status = value
        End Set
    End Property

    ''' <summary>
    ''' RestorePrep and RestorePrepCloud clear this at the start of each restore. It stays empty on
    ''' success and holds text starting "Warning:" when the restore finished but some Data entries
    ''' were skipped. Any other text marks a step that failed.
    ''' </summary>
    Private Shared _restore_error As String = ""
    'Reports any errors (string) after running a file restore
    Public Shared Property restore_error As String
        Get
            Return _restore_error
        End Get
        Set(ByVal value As String)
            _restore_error = value
        End Set
    End Property

    ''' <summary>
    ''' BackupConfigProc sets this in fixed steps (0, 10, 30, 60, 80, 90, 95, 100). It is not reset
    ''' when a backup fails, so it can stay at the last step reached.
    ''' </summary>
    Private Shared _backup_progress As Integer
    'Reports a percentage on how complete a backup is
    Public Shared Property backup_progress As Integer
        Get
            Return _backup_progress
        End Get
        Set(ByVal value As Integer)
            _backup_progress = value
        End Set
    End Property

    ''' <summary>
    ''' The worker sets this true only after its free-space check passes. It is set false both on
    ''' completion and in the failure handler. BackupConfigStart reads it to refuse another run.
    ''' </summary>
    Private Shared _backup_is_running As Boolean
    ''' <summary>
    ''' Property to identify if a backup is running
    ''' </summary>
    Public Shared Property backup_is_running As Boolean
        Get
            Return _backup_is_running
        End Get
        Set(ByVal value As Boolean)
            _backup_is_running = value
        End Set
    End Property

    ''' <summary>
    ''' Holds either a bare file name or a full path. It must be assigned before the worker thread
    ''' starts, because RestorePrepProc and RestorePrepCloudProc read it instead of taking a
    ''' parameter.
    ''' </summary>
    Private Shared _restore_File As String = ""
    'Backup file to restore
    Public Shared Property restore_File As String
        Get
            Return _restore_File
        End Get
        Set(ByVal value As String)
            _restore_File = value
        End Set
    End Property

    ''' <summary>
    ''' RestorePrep seeds this with 10, and RestorePrepProc advances it through 20, 30, 50, 70 and
    ''' 100. Every failure path resets it to 0, so 0 together with a non-empty restore_error means
    ''' the preparation stopped.
    ''' </summary>
    Private Shared _restore_prep_progress As Integer
    'Property to report the percentage of completed steps in the process to abstract the backup data to its original position
    Public Shared Property restore_prep_progress As Integer
        Get
            Return _restore_prep_progress
        End Get
        Set(ByVal value As Integer)
            _restore_prep_progress = value
        End Set
    End Property

    Private Shared _upload_file_complete As Boolean
    Public Shared Property upload_file_complete As Boolean
        Get
            Return _upload_file_complete
        End Get
        Set(ByVal value As Boolean)
            _upload_file_complete = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the automatic-backup settings into globals from the "Settings" section, each with its
    ''' own default: start time "3:00", local backups on, cloud backups off, day mask "127", folder
    ''' "default", keep "3". Each read has its own Try, so a value that cannot be read or converted
    ''' to its global's type leaves that global unchanged. The remaining reads still run.
    ''' </summary>
    Public Shared Sub Init()
        Try
            gAutoBackupStartTime = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackupStartTime", "3:00").Trim()
        Catch ex As Exception

        End Try

        Try
            gAutoBackup = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackup", "True").Trim()
        Catch ex As Exception

        End Try

        Try
            gAutoCloudBackup = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoCloudBackup", "False").Trim()
        Catch ex As Exception

        End Try

        Try
            ' CheckTimeToBackup tests this mask against one BACK_DAYS flag per weekday.
            gAutoBackupDays = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackupDays", "127").Trim()
        Catch ex As Exception

        End Try

        Try
            gAutoBackupFolder = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackupFolder", "default").Trim()
        Catch ex As Exception

        End Try

        Try
            gAutoBackupMaxToKeep = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackupMaxToKeep", "3").Trim()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resolves the folder that holds backup zips and their JSON descriptors. With force_default,
    ''' or a setting of "default" in any letter case, it returns html\backups under the program
    ''' path. Otherwise a trailing backslash is added when the configured folder ends with neither
    ''' separator, so "D:\Bk" becomes "D:\Bk\" before FixPath. Callers append a file name directly,
    ''' which is why the trailing separator matters.
    ''' </summary>
    Shared Function BackupFolder(Optional force_default As Boolean = False) As String
        Dim path As String
        If force_default Or gAutoBackupFolder.ToLower() = "default" Then
            path = Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\backups\")
        Else
            path = gAutoBackupFolder
            If (Not path.EndsWith("\") And Not path.EndsWith("/")) Then
                path = path & "\"
            End If
            path = Global_Utils.FixPath(path)
        End If
        Return path
    End Function

    ''' <summary>
    ''' Returns the same html\backups path as BackupFolder(True), whatever argument is passed.
    ''' </summary>
    Shared Function BackupFolderDefault(Optional force_default As Boolean = False) As String
        Return Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\backups\")
    End Function

    ''' <summary>
    ''' Formats the configured start time with the current culture's short-time pattern; for
    ''' example, a "3:00" setting shows as "3:00 AM" under en-US.
    ''' </summary>
    Shared Function auto_backup_time() As String
        Return gAutoBackupStartTime.ToString("t")
    End Function

    ''' <summary>
    ''' Reports, as text, the newest creation time among the zip files in the backup folder.
    ''' Creation time is compared, not last write time, whatever the variable is called. With no zip
    ''' files the loop never runs and the string form of Date.MinValue is returned. A missing folder
    ''' (logged as a warning) and an enumeration error (logged as an error) both return "Error
    ''' accessing backup folder".
    ''' </summary>
    Shared Function last_local_backup() As String
        Try
            If Not IO.Directory.Exists(BackupFolder()) Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "The selected backup folder does not exist or is offline")
                Return "Error accessing backup folder"
            End If
            Dim zFiles = Directory.EnumerateFiles(BackupFolder(), "*.zip")
            Dim lastwrite As DateTime = Date.MinValue
            For Each s As String In zFiles
                Dim write = IO.File.GetCreationTime(s)
                If write > lastwrite Then
                    lastwrite = write
                End If
            Next
            ' The implicit conversion to the String return type turns the DateTime into text, so
            ' its format follows the current culture.
            Return lastwrite
        Catch ex As Exception
            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to access the backup files to determine the last backup time: " & ex.Message)
        End Try
        Return "Error accessing backup folder"
    End Function

    ''' <summary>
    ''' available_cloud_restore_dates fills this cache and GetCloudRestoreList reads it, so the
    ''' cloud dates must be fetched before a cloud restore list is requested. Until then it is
    ''' Nothing, the loop throws inside the Try, and GetCloudRestoreList returns an empty list.
    ''' </summary>
    Private Shared CloudBackupFilesList As ConnectionInfo.BackupFilesList
    ''' <summary>
    ''' Set when a cloud backup could not start because subscription data was missing. The next
    ''' CheckTimeToBackup call that passes the interval test consumes it and starts the cloud backup
    ''' without waiting for the scheduled minute.
    ''' </summary>
    Private Shared CloudBackupPending As Boolean = False

    ''' <summary>
    ''' Builds an option string from the cloud file list, returning "disable: []" when the cloud
    ''' connection is down, missing or throws. Each file date becomes a "[year,month,day]" triple
    ''' with a zero-based month, so a file from day 5 of month 3 becomes "[&lt;year&gt;,2,5]". The
    ''' dictionary drops repeats, so several backups on one day give one triple. The triples follow
    ''' a leading "true,".
    ''' </summary>
    Shared Function available_cloud_restore_dates() As String
        Try
            Dim available_dates As New Dictionary(Of String, String)
            If Not Global_Vars2.MyHSIsConnected Or Global_Vars2.myhs Is Nothing Then
                Return "disable: []"
            End If

            ' A new list request is made on every call, and the result replaces the cache read by
            ' GetCloudRestoreList.
            Dim backupfileslist = Global_Vars2.myhs.MyHSConnection.BackupFilesListRequest
            CloudBackupFilesList = backupfileslist

            For Each pfile As ConnectionInfo.BackupFilesListItem In backupfileslist.files
                Try
                    ' Year, month - 1, day
                    Dim str_date As String = "[" & pfile.filedate.Year.ToString & "," & pfile.filedate.Month - 1.ToString & "," & pfile.filedate.Day.ToString & "]"
                    If Not available_dates.ContainsKey(str_date) Then
                        available_dates.Add(str_date, str_date)
                    End If
                Catch ex As Exception

                End Try


            Next
            Return "disable: [" & "true," & String.Join(",", available_dates.Select(Function(x) x.Key)) & "]"
        Catch ex As Exception

        End Try
        Return "disable: []"
    End Function

    ''' <summary>
    ''' Builds the same option format as available_cloud_restore_dates, but from the JSON
    ''' descriptors stored beside local zips. A descriptor counts only when its zip still exists in
    ''' the same folder, so pruned or moved zips drop out. An unreadable descriptor is skipped
    ''' without affecting the others.
    ''' </summary>
    Shared Function available_restore_dates() As String
        Try
            Dim available_dates As New Dictionary(Of String, String)
            Dim fileEntries = Directory.EnumerateFiles(BackupFolder(), "*.json")
            Dim pFile As Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc
            ' Shared by every descriptor read. TypeNameHandling.Auto lets type names embedded in
            ' the JSON choose the runtime type where it differs from the declared one.
            Dim json_settings = New Newtonsoft.Json.JsonSerializerSettings
            json_settings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
            json_settings.NullValueHandling = 1
            json_settings.DefaultValueHandling = 1

            For Each path In fileEntries
                Try
                    pFile = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc)(File.ReadAllText(path), json_settings)
                    ' The descriptor's Filename is a bare name, so the zip is looked for in the
                    ' same folder the descriptor came from.
                    If File.Exists(BackupFolder() & pFile.Filename) Then
                        Try
                            ' Year, month - 1, day
                            Dim str_date As String = "[" & pFile.BackupDate.Year.ToString & "," & pFile.BackupDate.Month - 1.ToString & "," & pFile.BackupDate.Day.ToString & "]"
                            If Not available_dates.ContainsKey(str_date) Then
                                available_dates.Add(str_date, str_date)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try


            Next
            ' Cloud-bound backups are always written to the default folder, so it is scanned as
            ' well when a custom folder is configured. When the two paths are equal the second
            ' scan is skipped, so no folder is read twice.
            If BackupFolder() <> BackupFolder(True) Then
                fileEntries = Directory.EnumerateFiles(BackupFolder(True), "*.json")
                For Each path In fileEntries
                    Try
                        pFile = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc)(File.ReadAllText(path), json_settings)
                        If File.Exists(BackupFolder(True) & pFile.Filename) Then
                            Try
                                ' Year, month - 1, day
                                Dim str_date As String = "[" & pFile.BackupDate.Year.ToString & "," & pFile.BackupDate.Month - 1.ToString & "," & pFile.BackupDate.Day.ToString & "]"
                                If Not available_dates.ContainsKey(str_date) Then
                                    available_dates.Add(str_date, str_date)
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Catch ex As Exception

                    End Try


                Next
            End If
            Return "disable: [" & "true," & String.Join(",", available_dates.Select(Function(x) x.Key)) & "]"
        Catch ex As Exception
        End Try
        Return "disable: []"
    End Function


    ''' <summary>
    ''' Returns the cached cloud files whose date matches restore_date on year, month and day, each
    ''' as a short-time label plus file name. An exception raised inside the loop stops the search,
    ''' and only the matches found so far are returned.
    ''' </summary>
    Shared Function GetCloudRestoreList(restore_date As Date) As List(Of restore_item)
        Dim ans As New List(Of restore_item)
        Try
            For Each pfile As ConnectionInfo.BackupFilesListItem In CloudBackupFilesList.files
                Try
                    If restore_date.Year = pfile.filedate.Year And restore_date.Month = pfile.filedate.Month And restore_date.Day = pfile.filedate.Day Then
                        ans.Add(New restore_item(pfile.filedate.ToString("t"), pfile.filename))
                    End If

                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
        Return ans

    End Function

    ''' <summary>
    ''' Local counterpart of GetCloudRestoreList. It reads each JSON descriptor in the configured
    ''' folder, and in the default folder when the two differ. It returns one restore_item per
    ''' descriptor whose zip exists and whose BackupDate falls on restore_date's calendar day. The
    ''' file name is stored bare, so RestorePrepProc searches both folders to locate it again. An
    ''' error enumerating a folder ends the search and returns whatever was found.
    ''' </summary>
    Shared Function GetRestoreList(restore_date As Date) As List(Of restore_item)
        Dim ans As New List(Of restore_item)
        Try
            Dim fileEntries = Directory.EnumerateFiles(BackupFolder(), "*.json")
            Dim pFile As Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc
            Dim json_settings = New Newtonsoft.Json.JsonSerializerSettings
            json_settings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
            json_settings.NullValueHandling = 1
            json_settings.DefaultValueHandling = 1
            For Each path In fileEntries
                Try
                    pFile = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc)(File.ReadAllText(path), json_settings)
                    If File.Exists(BackupFolder() & pFile.Filename) Then
                        Try
                            If restore_date.Year = pFile.BackupDate.Year And restore_date.Month = pFile.BackupDate.Month And restore_date.Day = pFile.BackupDate.Day Then
                                ' The "t" format gives only the short time for display; the file
                                ' name is what a restore is started from.
                                ans.Add(New restore_item(pFile.BackupDate.ToString("t"), pFile.Filename))
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
            Next

            If BackupFolder() <> BackupFolder(True) Then
                fileEntries = Directory.EnumerateFiles(BackupFolder(True), "*.json")
                For Each path In fileEntries
                    Try
                        pFile = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc)(File.ReadAllText(path), json_settings)
                        If File.Exists(BackupFolder(True) & pFile.Filename) Then
                            Try
                                If restore_date.Year = pFile.BackupDate.Year And restore_date.Month = pFile.BackupDate.Month And restore_date.Day = pFile.BackupDate.Day Then
                                    ans.Add(New restore_item(pFile.BackupDate.ToString("t"), pFile.Filename))
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If

        Catch ex As Exception

        End Try
        Return ans
    End Function

    ''' <summary>
    ''' Starts the backup configuration process
    ''' </summary>
    ''' <returns>A string that contains any error messages after conducting the requested backup operation</returns>
    Shared Function BackupConfigStart(local As Boolean) As String
        Try
            ' This start message is logged before the running check, so it also appears when the
            ' request is then refused.
            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Data backup has started, events will not run while backup is running")

            ' The worker thread sets this flag itself, after its disk-space check.
            If backup_is_running Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "A data backup is already running, backup not started.")
                Return "A back up is already in progress"
            End If

            ' The structure is boxed into ParameterizedThreadStart's Object argument and delivered
            ' to BackupConfigProc. local=True means a backup kept in the configured folder; False
            ' means a cloud-bound backup written to the default folder.
            Dim th_parms As thread_parms
            th_parms.local = local

            Dim autobutime As New Thread(New ParameterizedThreadStart(AddressOf BackupConfigProc))
            autobutime.Start(th_parms) ' Send the local as a paramater.
        Catch ex As Exception
            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error in setting up for backup: " & ex.Message)
        End Try

        ' Only the already-running case returns text. A setup failure is logged and still returns
        ' an empty string. The backup's own outcome is reported later through backup_status.
        Return ""
    End Function

    ''' <summary>
    ''' Confirms if it is time to create a data backup
    ''' </summary>
    ''' <param name="TimeCheck">DateTime input to check against</param>
    Shared Sub CheckTimeToBackup(TimeCheck As DateTime)
        Try
            ' Decides on each call whether a local or a cloud backup starts now. A local backup
            ' needs today's bit set in gAutoBackupDays and an hour and minute equal to
            ' gAutoBackupStartTime. A cloud backup is considered only when no local backup was
            ' chosen on this call, and it follows the subscription's interval type, day and time.
            ' DOW_check ends true only when one of these paths fires, and local_back then tells
            ' BackupConfigStart which kind to run.
            Dim DOW_check As Boolean = False
            If Not gAutoBackup And Not gAutoCloudBackup Then
                Exit Sub
            End If

            Dim local_back = False
            If gAutoBackup Then
                ' "And" yields a non-zero number when that weekday's flag is set in the mask, and
                ' If treats any non-zero value as True.
                Select Case CType(TimeCheck.DayOfWeek, DayOfWeek)
                    Case System.DayOfWeek.Monday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_MON) Then DOW_check = True
                    Case DayOfWeek.Tuesday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_TUE) Then DOW_check = True
                    Case DayOfWeek.Wednesday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_WED) Then DOW_check = True
                    Case DayOfWeek.Thursday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_THU) Then DOW_check = True
                    Case DayOfWeek.Friday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_FRI) Then DOW_check = True
                    Case DayOfWeek.Saturday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_SAT) Then DOW_check = True
                    Case DayOfWeek.Sunday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_SUN) Then DOW_check = True
                End Select

                If DOW_check Then
                    ' Only hour and minute are compared, so every call during the matching minute
                    ' fires; a 3:00 setting matches calls from 3:00:00 through 3:00:59.
                    If gAutoBackupStartTime.Hour = TimeCheck.Hour And gAutoBackupStartTime.Minute = TimeCheck.Minute Then
                        local_back = True
                        WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Scheduled local backup has started.")
                    Else
                        ' Clearing the flag here keeps a matching weekday from starting a backup
                        ' at the wrong time.
                        DOW_check = False
                    End If
                End If
            End If

            ' A local backup chosen in the same minute takes priority, so one call never starts
            ' both kinds.
            If gAutoCloudBackup And Not local_back And gMyHomeSeerEnabled Then
                If Global_Vars2.MyHSIsConnected And Global_Vars2.myhs IsNot Nothing Then
                    ' Subscription data is requested once, on demand. If it is still missing, the
                    ' pending flag lets a later check start the cloud backup as soon as the
                    ' interval test passes.
                    If Global_Vars2.myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                        Global_Vars2.myhs.MyHSConnection.SubscriptionRequest(True)
                        If Global_Vars2.myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information is not available, check your MyHS account, will try again later.")
                            CloudBackupPending = True
                            Exit Sub
                        End If
                    End If

                    'check the backup interval type
                    Dim backup_interval_time = ConnectionInfo.eBackupInterval.Daily
                    Dim backup_interval_interval As String = ""
                    Try
                        backup_interval_time = Global_Vars2.myhs.MyHSConnection.SubscriptionReturn.BackupInterval
                    Catch ex As Exception
                        WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval is not available, check your MyHS account")
                        Exit Sub
                    End Try
                    Try
                        backup_interval_interval = Global_Vars2.myhs.MyHSConnection.SubscriptionReturn.BackupIntervalTime
                    Catch ex As Exception
                        WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval time is not available, check your MyHS account")
                        Exit Sub
                    End Try

                    ' Daily always passes, Monthly requires the day of the month to equal
                    ' BackupIntervalValue, and Weekly compares it with the DayOfWeek value (Sunday
                    ' = 0 through Saturday = 6), so 1 selects Monday. Any other interval value
                    ' falls through to the time check.
                    Select Case CType(backup_interval_time, ConnectionInfo.eBackupInterval)
                        Case ConnectionInfo.eBackupInterval.Daily
                            DOW_check = True
                        Case ConnectionInfo.eBackupInterval.Monthly
                            If TimeCheck.Day <> Global_Vars2.myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue Then
                                Exit Sub
                            End If
                        Case ConnectionInfo.eBackupInterval.Weekly
                            If TimeCheck.DayOfWeek <> Global_Vars2.myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue Then
                                Exit Sub
                            End If
                    End Select

                    ' A pending retry runs at once without matching the subscription time.
                    ' Otherwise BackupIntervalTime must parse as a time whose hour and minute
                    ' equal this call's; for example, "02:30" matches only during minute 2:30.
                    If CloudBackupPending Then
                        CloudBackupPending = False
                        DOW_check = True
                    Else
                        Dim dt As DateTime
                        If DateTime.TryParse(backup_interval_interval, dt) Then
                            If TimeCheck.Hour = dt.Hour And TimeCheck.Minute = dt.Minute Then
                                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Scheduled cloud backup has started.")
                                DOW_check = True
                            Else
                                Exit Sub
                            End If
                        Else
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval time is not valid, check your MyHS account.")
                            Exit Sub
                        End If
                    End If
                Else
                    ' When the cloud connection is unavailable nothing is marked pending.
                    ' DOW_check is already false here, so this call starts no backup.
                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "MyHS is not available, maybe not connected, not attempting check if a cloud backup should be performed, will try again later.")
                End If


            End If


            If DOW_check Then  ' if it is scheduled to run today then start it now.
                ' local_back False at this point means the run is a cloud-bound backup.
                If BackupConfigStart(local_back) <> "" Then
                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Scheduled backup did not run, see log for errors")
                End If
            End If


        Catch ex As Exception

            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Scheduled backup did not run: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Starts the restore prep for a cloud file procedure to do internal checks on the source and destination files
    ''' </summary>
    ''' <param name="BackupFile">A string with the file name to be restored</param>
    Shared Sub RestorePrepCloud(BackupFile As String)
        ' The error text is cleared before the thread starts, so a poller never sees a message
        ' left over from the previous restore.
        restore_error = ""
        restore_File = BackupFile
        Dim th As New Thread(AddressOf RestorePrepCloudProc)
        th.Start()
    End Sub


    Friend Shared DownloadProcess As Global_Utils.WebDownloadFileWithProgress

    ''' <summary>
    ''' Asks the cloud connection to prepare the named backup. It then downloads the file over HTTPS
    ''' from the subscription's tunnel server into the default html\backups folder, and calls
    ''' RestorePrepProc on this same thread. If the prepare request does not answer OK, the method
    ''' ends without touching restore_error or progress. A download that finishes without setting
    ''' done, or any exception, sets restore_error.
    ''' </summary>
    Private Shared Sub RestorePrepCloudProc()
        Try
            If Global_Vars2.myhs.MyHSConnection.BackupFilePrepRequest(restore_File) = ConnectionInfo.eBackupFilePrepResponse.OK Then
                ' start a download of the file
                DownloadProcess = New Global_Utils.WebDownloadFileWithProgress
                If Global_Vars2.myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to download backup file, subscription info not available.")
                    Exit Sub
                End If

                Dim tserver As String = Global_Vars2.myhs.MyHSConnection.SubscriptionReturn.TunnelServer

                ' The file always lands in the default folder, which RestorePrepProc searches
                ' after the configured one.
                DownloadProcess.DownloadData("https://" & tserver & "/files/" & restore_File & "?backupfilerequest=" & restore_File, "", "", Scheduler.Global_Vars2.gExePath & "\html\backups\" & restore_File)

                ' wait until the datadownload is finished
                Do
                    ' Polls every 10 ms until the downloader clears busy. There is no timeout, so
                    ' this thread waits for as long as the download runs.
                    Thread.Sleep(10)
                Loop While DownloadProcess.busy

                ' busy false with done false means the download stopped before completing.
                If Not DownloadProcess.done Then
                    restore_error = "Error downloading backup file"
                    Exit Sub
                End If

                ' Called synchronously, so restore_File still names the downloaded file when
                ' RestorePrepProc resolves it.
                RestorePrepProc()

            End If
        Catch ex As Exception
            restore_error = "Error downloading backup file: " & ex.Message
            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Downloading backup file: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Starts a restore prep process to do internal checks on the source and destination files
    ''' </summary>
    ''' <param name="BackupFile">A string with the file name to be restored</param>
    Shared Sub RestorePrep(BackupFile As String)
        restore_error = ""
        restore_File = BackupFile
        ' The value 10 tells a poller that preparation has begun before the worker reaches its
        ' first step.
        restore_prep_progress = 10
        Dim th As New Thread(AddressOf RestorePrepProc)
        th.Start()
    End Sub

    ''' <summary>
    ''' Prepares for and performs the file upload process to abstract the backup data back to its original position
    ''' </summary>
    Public Shared Sub RestorePrepProc()
        ' Unpacks a backup into the RestoreConfig folder under the program path. The outer zip is
        ' copied there and extracted, which yields the inner Data, Config and scripts zips plus
        ' the optional Media and Dashboards zips that BackupConfigProc writes. Each inner zip is
        ' then extracted to a folder of the same name. Data uses the error-tolerant ZipExtractor,
        ' which counts and skips entries it cannot write. The others use
        ' ZipFile.ExtractToDirectory, where any failure aborts the whole preparation with progress
        ' 0.
        Dim bFile As String = restore_File
        ' The whole RestoreConfig tree is removed first because ZipFile.ExtractToDirectory throws
        ' when a target file already exists. A missing folder makes Delete throw, which is
        ' ignored.
        Try
            ' delete our restore config path zip file and the actual base path
            ' the base path will be made up of the zip file contents by the next sub
            Directory.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig"), True)
        Catch ex As Exception
        End Try

        ' A bare name is looked up in the configured backup folder first; a value containing
        ' either separator is used as given.
        If Not bFile.Contains("\") And Not bFile.Contains("/") Then
            bFile = BackupFolder() & restore_File
        End If

        ' Falls back to the default html\backups folder, where cloud-bound backups and downloaded
        ' cloud files are stored.
        If Not File.Exists(bFile) Then
            bFile = BackupFolder(True) & restore_File
        End If


        If Not File.Exists(bFile) Then
            restore_error = "Cannot find file: " & bFile
            restore_prep_progress = 0
            Exit Sub
        Else
            If Not IO.Directory.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig")) Then
                Try
                    Directory.CreateDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig"))
                Catch ex As Exception
                    restore_error = "Error creating directory: " & ex.Message
                    restore_prep_progress = 0
                    Exit Sub
                End Try
            End If
            Try
                ' Copy overwrites, so restoring the same file again does not fail at this step.
                File.Copy(bFile, Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\" & Path.GetFileName(bFile)), True)
            Catch ex As Exception
                WriteMon("Error", "Copying restore file to its destination: " & ex.Message)
                restore_error = "Copying restore file to its destination: " & ex.Message
                restore_prep_progress = 0
                Exit Sub
            End Try


            restore_prep_progress = 20

            Try
                ' RestoreConfig was emptied above, so before this runs it holds only the copied
                ' outer zip, and the inner zips are extracted beside it.
                ZipFile.ExtractToDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\" & Path.GetFileName(bFile)), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\"))


                restore_prep_progress = 30
                ' Data is extracted entry by entry, so a failure on one file raises ErrorCount
                ' instead of throwing. If Data.zip is missing, the extractor resets the count to 0
                ' and returns without error.
                ZipExtractor.ExtractZipWithSkippingErrors(
                    Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Data.zip"),
                    Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Data")
                )
                restore_prep_progress = 50
                ' Config and scripts are required: a missing inner zip throws, and the catch below
                ' reports it.
                ZipFile.ExtractToDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Config.zip"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Config"))
                restore_prep_progress = 70
                ZipFile.ExtractToDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\scripts.zip"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\scripts"))
                ' Media and the two Dashboards archives are optional, so backups made without
                ' those archives still restore.
                If File.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Media.zip")) Then
                    ZipFile.ExtractToDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Media.zip"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Media"))
                End If
                If File.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Dashboards_html.zip")) Then
                    ZipFile.ExtractToDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Dashboards_html.zip"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Dashboards_html"))
                End If
                If File.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Dashboards_images.zip")) Then
                    ZipFile.ExtractToDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Dashboards_images.zip"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\RestoreConfig\Dashboards_images"))
                End If

                restore_prep_progress = 80
                restore_prep_progress = 100
                ' ErrorCount holds the Data extraction's count and is compared late-bound because
                ' it is untyped. Progress already reads 100 at this point, so a poller should read
                ' restore_error after seeing 100.
                If ZipExtractor.ErrorCount > 0 Then
                    restore_error = "Warning: The restore completed but there were " & ZipExtractor.ErrorCount.ToString() & " errors extracting files from the backup zip file, some files may not be restored. This may be due to a file length being too long which can happen when restoring from Linux to Windows. Most likely the files are not needed. Enable Developer mode in setup to see the affected files."
                End If

            Catch ex As Exception
                restore_error = "Error unzipping backup file: " & ex.Message
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error unzipping backup file: " & ex.Message)
                restore_prep_progress = 0
                Exit Sub
            End Try

            restore_prep_progress = 100
        End If
    End Sub

    ''' <summary>
    ''' Scans backups folder and deletes files if the total number of zip files exceeds the maximum
    ''' </summary>
    Private Shared Sub PruneBackups()
        ' Deletes the oldest zips, by creation time, in the configured backup folder until no more
        ' than gAutoBackupMaxToKeep remain, and removes each zip's JSON descriptor with it. The
        ' folder is re-enumerated on every pass. For example, keeping 3 with 5 zips deletes the
        ' two oldest in two passes, and the third pass finds 3 and exits.
        Dim loops As Integer
        Try
            Do
                Dim zFiles = Directory.EnumerateFiles(BackupFolder(), "*.zip")
                If zFiles.Count() <= gAutoBackupMaxToKeep Then
                    Exit Sub
                End If
                loops += 1
                ' The cap of 10 passes bounds the loop even when deletions keep leaving the count
                ' above the maximum.
                If loops > 10 Then
                    Exit Sub
                End If
                ' find the oldest one and delete it
                Dim lastwrite As DateTime = DateTime.Now
                Dim lastfile As String = ""
                For Each s As String In zFiles
                    Dim write = IO.File.GetCreationTime(s)
                    If write < lastwrite Then
                        lastwrite = write
                        lastfile = s
                    End If
                Next
                If lastfile <> "" Then
                    Try
                        IO.File.Delete(lastfile)
                    Catch ex As Exception
                        WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Pruning backup files: " & ex.Message)
                        ' Stopping on a failed delete avoids choosing the same undeletable file on
                        ' every pass.
                        Exit Sub
                    End Try
                    Try
                        ' The descriptor is removed on a best-effort basis, and failure to delete
                        ' it is ignored.
                        IO.File.Delete(lastfile.Replace(".zip", ".json")) ' delete the json text file too
                    Catch ex As Exception

                    End Try
                End If
            Loop

        Catch ex As Exception
            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Pruning backup files: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a description file (JSON) that helps to identify the zip files that should be used for upload
    ''' </summary>
    ''' <param name="sDestFile">Zip file to describe</param>
    Shared Sub CreateUploadfileJson(sDestFile As String, force_default_location As Boolean)
        ' Writes a JSON descriptor beside a zip, with the same name and a .json extension, in the
        ' configured or the default folder. Unlike the descriptor BackupConfigProc writes, this
        ' one leaves md5sum empty and FileSize 0. BackupDate is the time of this call. A write
        ' failure is ignored.
        Dim fname As String = (BackupFolder(force_default_location) & sDestFile).Replace(".zip", ".json")
        Dim ddesc As Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc = New Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc

        ddesc.BackupDate = DateTime.Now
        ddesc.BackupType = Scheduler.HSPI_HSTOUCH.FoscamFinder.BackupTypes.DATA
        ddesc.Filename = sDestFile
        ddesc.FileType = Scheduler.HSPI_HSTOUCH.FoscamFinder.FileTypes.BACKUP
        ddesc.LicenseID = Scheduler.clsRegister.GetLicenseID("valbedex")
        ddesc.md5sum = ""
        ddesc.FileSize = 0

        Dim json_settings = New Newtonsoft.Json.JsonSerializerSettings
        ' The date format is set by its numeric enum value, and available_restore_dates and
        ' GetRestoreList later read BackupDate back from this serialized form.
        json_settings.DateFormatHandling = 1

        Dim json_desc As String = Newtonsoft.Json.JsonConvert.SerializeObject(ddesc, json_settings)
        Try
            System.IO.File.WriteAllText(fname, json_desc)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Carries the local flag into the worker thread through the single Object argument that
    ''' ParameterizedThreadStart allows.
    ''' </summary>
    Private Structure thread_parms
        Dim local As Boolean
    End Structure

    ''' <summary>
    ''' Performs the backup of the configuration settings
    ''' </summary>
    Private Shared Sub BackupConfigProc(th_parms As thread_parms)
        ' Runs a full backup on a worker thread. It checks free space, pauses the system and waits
        ' for the callback queue to drain. It zips the Data, Config, scripts and Media folders and
        ' both Dashboards folders into ConfigBackup, then packs that folder into one timestamped
        ' zip with a JSON descriptor. For cloud-bound backups it moves both files into uploads
        ' when allowed. Finally it clears the pause and reports. Local backups are pruned
        ' afterwards.
        Try
            Dim mid_space As Long = GetFreeDiskSpace()
            Dim backup_to_cloud As Boolean = False
            If th_parms.local = False Then
                backup_to_cloud = True
            End If

            Try
                ' A result of -1 lets the backup proceed. Any other result below 1000000000 stops
                ' the run before any state changes, so backup_is_running, the pause flag and the
                ' start event are left untouched.
                If mid_space < 1000000000 And mid_space <> -1 Then
                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Cannot backup, not enough free space on drive")
                    backup_status = "Cannot run, not enough drive space"
                    Exit Sub
                End If
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Error checking disk free space, will attempt backup anyway: " & ex.Message)
            End Try

            backup_progress = 0
            ' Set before the archives are built, and cleared on both the success and the failure
            ' path below.
            Scheduler.Global_Vars.gPauseSystem = True
            backup_status = "Running"
            backup_is_running = True

            Dim sw = New Stopwatch
            sw.Start()
            ' Paired with the stop event after the Try, which fires whether the backup succeeded
            ' or failed.
            Global_Utils.BackupChangeEvent(Enums.eBackupChangeEvent.start)

            ' Waits for hsiface.cbqueue to empty, polling every 10 ms. It gives up after 30
            ' seconds on the stopwatch, so a busy queue cannot hold the backup indefinitely.
            Do
                Thread.Sleep(10)
            Loop While Global_Vars2.hsiface.cbqueue.Count > 0 And sw.ElapsedMilliseconds < 30000

            If Not Directory.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup")) Then
                Try
                    Directory.CreateDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup"))
                Catch
                End Try
            End If

            ' Stale inner zips from an earlier run are removed first, so a folder that fails to
            ' zip this time cannot carry old data into the new backup.
            If IO.File.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Data.zip")) Then
                Try
                    IO.File.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Data.zip"))
                Catch
                End Try
            End If
            If IO.File.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Config.zip")) Then
                Try
                    IO.File.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Config.zip"))
                Catch
                End Try
            End If
            If IO.File.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\scripts.zip")) Then
                Try
                    IO.File.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\scripts.zip"))
                Catch
                End Try
            End If
            If IO.File.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Media.zip")) Then
                Try
                    IO.File.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Media.zip"))
                Catch
                End Try
            End If

            If IO.File.Exists(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\html.zip")) Then
                Try
                    IO.File.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\html.zip"))
                Catch
                End Try
            End If

            backup_progress = 10

            Try
                ' The filter excludes file names containing ".log" or ".jsonl" and the exact name
                ' "log.txt". Every folder zipped below passes all of its files.
                Global_Utils.CreateFromDirectoryLocal(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\Data"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Data.zip"),
                                                    CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                                        Function(fileName) Not fileName.Contains(".log") And Not fileName.Contains(".jsonl") And fileName <> "log.txt")
            Catch ex As Exception
                ' Each folder archive has its own Try, so a missing or locked folder only logs an
                ' error and the backup continues without that part.
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to backup Data folder: " & ex.Message)
            End Try

            backup_progress = 30

            Try
                Global_Utils.CreateFromDirectoryLocal(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\Config"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Config.zip"),
                                                    CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                                        Function(fileName) True)
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to backup Config folder: " & ex.Message)
            End Try

            backup_progress = 60
            Try
                Global_Utils.CreateFromDirectoryLocal(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\scripts"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\scripts.zip"),
                                                    CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                                        Function(fileName) True)
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to backup scripts folder: " & ex.Message)
            End Try
            Try
                Global_Utils.CreateFromDirectoryLocal(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\Media"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Media.zip"),
                                                    CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                                        Function(fileName) True)
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to backup media folder: " & ex.Message)
            End Try

            Try
                Global_Utils.CreateFromDirectoryLocal(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\Dashboards"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Dashboards_html.zip"),
                                                    CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                                        Function(fileName) True)
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to backup dashboards folder: " & ex.Message)
            End Try

            Try
                Global_Utils.CreateFromDirectoryLocal(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\images\Dashboards"), Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Dashboards_images.zip"),
                                                    CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                                        Function(fileName) True)
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Unable to backup dashboards images folder: " & ex.Message)
            End Try

            backup_progress = 80

            ' The timestamp parts are not zero-padded, so 14:07:09 on day 5 of month 3 gives
            ' "3_5_<year>-14_7_9.zip". Two backups started in the same second would produce the
            ' same name.
            Dim sDestFile As String = DateTime.Now.Month.ToString & "_" & DateTime.Now.Day.ToString & "_" & DateTime.Now.Year.ToString & "-" & DateTime.Now.Hour.ToString & "_" & DateTime.Now.Minute.ToString & "_" & DateTime.Now.Second.ToString & ".zip"

            backup_progress = 90

            ' backup_to_cloud forces the default html\backups folder, so only local backups use
            ' the configured folder.
            Dim path_file As String = BackupFolder(backup_to_cloud) & sDestFile

            ' Packs the whole ConfigBackup folder, including every inner zip left in it. This call
            ' throws if the file already exists, and the outer catch then reports a failed backup.
            System.IO.Compression.ZipFile.CreateFromDirectory(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup"), path_file)

            backup_progress = 95

            ' create the description file here
            Dim upload_json_file As String = (BackupFolder(backup_to_cloud) & sDestFile).Replace(".zip", ".json")
            Dim bfile As Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc = New Scheduler.HSPI_HSTOUCH.FoscamFinder.FileDesc

            bfile.BackupDate = DateTime.Now
            bfile.BackupType = Scheduler.HSPI_HSTOUCH.FoscamFinder.BackupTypes.DATA
            bfile.Filename = sDestFile
            bfile.FileType = Scheduler.HSPI_HSTOUCH.FoscamFinder.FileTypes.BACKUP
            bfile.LicenseID = Scheduler.clsRegister.GetLicenseID("valbedex")
            ' Unlike CreateUploadfileJson, this descriptor records the zip's MD5 and size.
            bfile.md5sum = Global_Utils.MD5Gen(path_file)
            bfile.FileSize = Global_Utils.GetFileSize(path_file)

            Dim json_settings = New Newtonsoft.Json.JsonSerializerSettings
            json_settings.DateFormatHandling = 1

            Dim json_desc As String = Newtonsoft.Json.JsonConvert.SerializeObject(bfile, json_settings)
            Try
                System.IO.File.WriteAllText(upload_json_file, json_desc)
            Catch ex As Exception
            End Try

            ' Files are moved into uploads only for cloud-bound backups, with cloud backup enabled
            ' and subscription data present. The uploads path is formed by replacing "backups"
            ' with "uploads" in the default-folder path. The local copies are deleted only after
            ' both copies succeed.
            If th_parms.local = False AndAlso gAutoCloudBackup AndAlso (gMyHomeSeerEnabled AndAlso
                IsNothing(Global_Vars2.myhs.MyHSConnection.SubscriptionReturn) = False) Then
                Try
                    ' move the files to my uploads folder so MyHS will upload them
                    ' this only occurs if the backup is done to the cloud and not locally (other plugins can do their own thing
                    System.IO.File.Copy(path_file, (BackupFolder(backup_to_cloud) & sDestFile).Replace("backups", "uploads"))
                    System.IO.File.Copy(upload_json_file, (BackupFolder(backup_to_cloud) & sDestFile).Replace(".zip", ".json").Replace("backups", "uploads"))
                    System.IO.File.Delete(path_file)
                    System.IO.File.Delete(upload_json_file)
                Catch ex As Exception
                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Error copying backup file to uploads folder: " & ex.Message)
                End Try
            End If


            ' Only the Config, scripts and Data inner zips are deleted here. A failure deleting
            ' one skips the deletes after it.
            Try
                System.IO.File.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Config.zip"))
                System.IO.File.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\scripts.zip"))
                System.IO.File.Delete(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\ConfigBackup\Data.zip"))
            Catch ex As Exception

            End Try

            ' Progress reaches 100 and backup_is_running turns false before pruning, so pollers
            ' see completion while old zips may still be being removed.
            backup_progress = 100
            Scheduler.Global_Vars.gPauseSystem = False
            backup_status = "Completed OK"
            backup_is_running = False
            sw.Stop()
            If th_parms.local = True Then
                ' Pruning runs only after local backups, since cloud-bound ones are written to the
                ' default folder and may have been moved to uploads.
                PruneBackups()
            End If
        Catch ex As Exception
            ' The failure path clears the pause and running flags but leaves backup_progress at
            ' the last step reached.
            Scheduler.Global_Vars.gPauseSystem = False
            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", "Executing backup: " & ex.Message)
            backup_status = "Failed with error: " & ex.Message
            backup_is_running = False
        End Try
        ' Runs after both the success and the failure path, matching the start event sent earlier.
        Global_Utils.BackupChangeEvent(Enums.eBackupChangeEvent.stop)
        WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Data backup has completed.")
    End Sub

    ''' <summary>
    ''' Pairs a time label with a file name for one backup on the chosen day, as built by
    ''' GetRestoreList and GetCloudRestoreList.
    ''' </summary>
    Public Class restore_item
        Public restore_time As String = ""
        Public restore_file As String = ""

        Public Sub New(ByVal rtime As String, ByVal rfile As String)
            restore_time = rtime
            restore_file = rfile
        End Sub
    End Class

    Public Class ZipExtractor
        ''' <summary>
        ''' Declared without a type, so it is an Object holding a boxed count. It is Shared, so
        ''' RestorePrepProc can read it after the extraction returns.
        ''' </summary>
        Public Shared ErrorCount

        ''' <summary>
        ''' Extracts a zip entry by entry, counting and skipping each entry that cannot be written
        ''' instead of stopping at the first failure. A missing source only prints to the console
        ''' and returns with ErrorCount at 0. Messages always go to the console and reach WriteMon
        ''' only when PluginDebug is set.
        ''' </summary>
        Public Shared Sub ExtractZipWithSkippingErrors(sourceZipFilePath As String, destinationDirectoryPath As String)
            ErrorCount = 0
            If Not File.Exists(sourceZipFilePath) Then
                Console.WriteLine($"Error: Source ZIP file not found at '{sourceZipFilePath}'")
                Return
            End If

            If Not Directory.Exists(destinationDirectoryPath) Then
                Directory.CreateDirectory(destinationDirectoryPath)
            End If

            ' The root is normalised to a full path ending in the separator, so the prefix test
            ' below cannot accept a sibling folder such as "Data2" for a root of "Data".
            Dim destinationRoot As String = Path.GetFullPath(destinationDirectoryPath)
            If Not destinationRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                destinationRoot &= Path.DirectorySeparatorChar
            End If

            Using archive As ZipArchive = ZipFile.OpenRead(sourceZipFilePath)
                For Each entry As ZipArchiveEntry In archive.Entries
                    Dim destinationFilePath As String = Path.Combine(destinationDirectoryPath, entry.FullName)

                    Try
                        destinationFilePath = Path.GetFullPath(destinationFilePath)
                        ' An entry whose resolved path leaves the destination, such as "..\x.txt",
                        ' is counted as an error and skipped instead of written.
                        If Not destinationFilePath.StartsWith(destinationRoot, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IOException("Entry path is outside the destination directory")
                        End If
                        ' Attempt to create the directory path for the entry
                        ' This handles cases where directories are listed in the zip but not explicitly,
                        ' and also handles errors during directory creation itself.
                        Directory.CreateDirectory(Path.GetDirectoryName(destinationFilePath))
                    Catch dirEx As Exception
                        ' If directory creation fails for a specific entry path, log it and skip.
                        ErrorCount += 1
                        Dim dirErrorMessage As String = $"Error extracting '{Path.GetDirectoryName(destinationFilePath)}': {dirEx.Message}. Skipping this directory."
                        Console.WriteLine(dirErrorMessage)
                        If Scheduler.Global_Vars2.PluginDebug Then
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", dirErrorMessage)
                        End If
                        Continue For ' Skip to the next entry
                    End Try

                    ' Entries with an empty Name are directory entries, and their folder was
                    ' already created above. Only file entries are written, and existing files are
                    ' overwritten.
                    Try
                        ' Only attempt to extract files, not directories themselves.
                        ' Directories are implicitly created when their contained files are extracted.
                        If Not String.IsNullOrEmpty(entry.Name) Then
                            ' ExtractToFile will typically overwrite existing files.
                            entry.ExtractToFile(destinationFilePath, True)
                        Else
                            Console.WriteLine($"Skipping directory entry: {entry.FullName}")
                        End If
                    Catch ioEx As IOException
                        ' Catch I/O errors (e.g., file in use, path too long)
                        ErrorCount += 1
                        Dim ioErrorMessage As String = $"IO error extracting '{entry.FullName}': {ioEx.Message}. Skipping this file."
                        Console.WriteLine(ioErrorMessage)
                        If Scheduler.Global_Vars2.PluginDebug Then
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", ioErrorMessage)
                        End If
                    Catch uaEx As UnauthorizedAccessException
                        ' Catch permission errors (e.g., writing to a restricted location)
                        ErrorCount += 1
                        Dim uaErrorMessage As String = $"Permission error extracting '{entry.FullName}': {uaEx.Message}. Skipping this file."
                        Console.WriteLine(uaErrorMessage)
                        If Scheduler.Global_Vars2.PluginDebug Then
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", uaErrorMessage)
                        End If
                    Catch ex As Exception
                        ' Catch any other unexpected exceptions
                        ErrorCount += 1
                        Dim errorMessage As String = $"Unexpected error extracting '{entry.FullName}': {ex.Message}. Skipping this file."
                        Console.WriteLine(errorMessage)
                        If Scheduler.Global_Vars2.PluginDebug Then
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "HomeSeer", errorMessage)
                        End If
                    End Try
                Next
            End Using

            Console.WriteLine("Extraction process completed.")
        End Sub
    End Class

End Class

End Namespace
