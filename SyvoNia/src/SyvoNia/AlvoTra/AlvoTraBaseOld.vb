' Loads a SQLite configuration file into the running scheduler and writes event rows back to it.
' LoadConfig checks the file's integrity and may swap in a ".last" backup, then points the class
' at the file through SetDB. It insists on one exact stored version, then reads devices, event
' groups, events, counters and timers in that order, handing each to DV_Request or EventManager.
' Every reader and writer opens its own short-lived connection through GetConnectionADODB, which
' falls back to the path held in mDBFileName, so SetDB must run before any of them. Device and
' event rows are decoded by scanning their columns by name and deserializing the object_data blob;
' rows whose version differs are queued in colDeviceReSave or colEventReSave, and rows that cannot
' be decoded are recorded in BadDevices or BadEventsList.
Imports Scheduler
Imports Scheduler.Classes
Imports System.Data.SQLite
Imports HomeSeerAPI
Imports ZenmeTo
Imports HomeSeerAPI.DeviceTypeInfo_m
Imports HomeSeerAPI.PlugExtraData


Namespace SyvoNia.AlvoTra
''' <summary>
''' State is per instance: the current database path, the ObjectVer value shared between the device
''' row reader and the V2 store converter, and the lists of records to resave or that failed to load
''' all live on this object, so only the instance that ran LoadConfig holds those results.
''' </summary>
Public Class AlvoTrabaseOld

    ''' <summary>
    ''' Mode for how to open the database.
    ''' </summary>
    ''' <remarks></remarks>
    Enum DBOpenMode
        ''' <summary>
        ''' GetConnectionADODB treats only Read specially: Read gives a read-only connection, while
        ''' Unknown, ReadWrite and Exclusive all open the file read/write with no further difference
        ''' between them.
        ''' </summary>
        Unknown = 0
        Read = 1
        ReadWrite = 2
        Exclusive = 3
    End Enum

    Friend DataBaseQ As New List(Of Global_Vars2.SaveDBItem)
    ''' <summary>
    ''' Set after the first "Opening" message is logged, so later connections on this instance do
    ''' not repeat it unless gDBFileNamePrev is non-empty and differs from mDBFileName.
    ''' </summary>
    Private bWroteDBName As Boolean = False
    Private gDBFileNamePrev As String = ""

    ''' <summary>
    ''' Default database path for every connection that does not pass its own file name; it is set
    ''' only through SetDB, which stores it already passed through FixPath.
    ''' </summary>
    Private mDBFileName As String = ""

    'main function to read the configuration database and load all of it.
    Public Function LoadConfig(ByVal FileName As String) As Boolean
        ' The name is normalised here and again inside LoadConfig_HSD before use; the result is
        ' True only when the whole load, through counters and timers, has finished.
        FileName = FixPath(FileName).Trim
        Return LoadConfig_HSD(FileName)
    End Function

    'Returns true if successfully loaded
    Private Function LoadConfig_HSD(ByVal filename As String) As Boolean
        Dim dev As Scheduler.Classes.DeviceClass = Nothing
        Dim colDevices As List(Of DeviceClass)
        Dim evClass As Scheduler.Classes.EventClass = Nothing
        Dim colEvents As List(Of EventClass)
        Dim emessage As String = ""
        Dim i As Integer
        Dim cnt As Int16
        Dim sTaskName As String = ""
        Dim sFieldName As String = ""
        Dim nEvCount As Integer = 0
        Dim DBErr As Boolean

        sTaskName = "Load Config"
        Dim sDevicesError As String

        ' The integrity check runs only on an existing file, because opening a missing path
        ' through GetConnectionADODB would create an empty database; a missing file is reported
        ' further down instead.
        If IO.File.Exists(filename) AndAlso (Not Has_DB_Integrity(filename)) Then
            WriteMon("Error", "Configuration file is corrupt, attempting to restore from backup")
            ' The backup name puts ".last" before the file's extension. For example,
            ' config.hsd becomes config.last.hsd.
            Dim filenamelast As String = IO.Path.ChangeExtension(filename, ".last" & IO.Path.GetExtension(filename))
            ' Restoration needs the backup to exist; without it nothing is changed and the file
            ' that failed the check goes on to the extension and version checks below.
            If IO.File.Exists(filenamelast) Then
                Try
                    ' The corrupt file is kept beside the original with ".bad" appended to the
                    ' full name, so config.hsd becomes config.hsd.bad; if that copy or the delete
                    ' below fails, the error is swallowed and the restore still goes ahead.
                    IO.File.Copy(filename, filename & ".bad")
                Catch ex As Exception
                    'can not save this file for inspection later.
                End Try
                Try
                    IO.File.Delete(filename)
                Catch ex As Exception
                    'can't delete the corrupt file.
                End Try
                ' This copy sits outside any Try, so if it throws, for example because the delete
                ' above failed and the target still exists, the exception leaves LoadConfig_HSD
                ' instead of being logged.
                IO.File.Copy(filenamelast, filename)
                'at this point we should have a good, valid database and info log will report the version of this database as part of the startup process.
            End If
        End If

        'HSD file time to open the database and load having tried to repair.
        nEvCount += 1

        ' DBLoaded is cleared before any step that can fail and set True only after timers load,
        ' so each early return leaves it False; the function's return value also starts as False.
        DBLoaded = False
        LoadConfig_HSD = False

        Try

            emessage = filename.Trim
            ' This test ignores case, so "Config.HSD" passes here.
            If Right(emessage.ToUpper, 4) = ".HSD" Then
                ' A missing .HSD file returns False here without calling SetDB, so mDBFileName
                ' keeps whatever path it held before; an existing file becomes the default path
                ' for all the readers called below.
                If Not IO.File.Exists(FixPath(emessage)) Then
                    WriteMon("Warning", "Cannot load configuration, file is missing: " & FixPath(emessage) & " (File will be created)")
                    LoadConfig_HSD = False
                    Exit Function
                Else
                    'set the global database name
                    SetDB(FixPath(emessage))
                End If
            Else
                ' Any other extension is refused before SetDB is reached, so a wrongly named file
                ' never becomes the default path for the later reads.
                WriteMon("Error", "LoadConfig was passed a filename that does not appear to have an HSD extension: " & filename)
                Return False
            End If
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error accessing configuration database: " & ex.Message)
            LoadConfig_HSD = False
            Exit Function
        End Try

        ' GetDBVersion takes no path and opens mDBFileName, which is why SetDB must run first.
        ' DBErr is True whenever no database_version column was read, including when the Control
        ' table has no row with ID 1.
        DBVersion_from_DB = GetDBVersion(DBErr)
        If DBErr Then
            WriteMon("Error", "Failed to get version information from configuration database (invalid database), data NOT loaded.")
            Return False
        End If
        ' Catches a database_version column that is present but holds zero or a negative number;
        ' the -1 error results are already caught through DBErr.
        If DBVersion_from_DB < 1 Then
            WriteMon("Error", "Failed to get version information from configuration database, data NOT loaded.")
            Return False
        End If

        ' Together with the next check this accepts exactly one value: a stored 20130226 is
        ' refused as older, 20130228 as newer, and only 20130227 goes on to load.
        If DBVersion_from_DB < 20130227 Then
            WriteMon("Error", "The configuration database is an older version, please update HS3 first, cannot load this database.")
            Return False
        End If

        If DBVersion_from_DB > 20130227 Then
            WriteMon("Error", "You cannot use a newer version of the HomeSeer database with this version of this software.")
            WriteMon("Error", "Your HomeSeer database is newer than what this version of HomeSeer expected.")
            WriteMon("Error", "Your HomeSeer database is version " & DBVersion_from_DB.ToString & _
                     " and this version of this program expected " & 20130227.ToString)
            Return False
        End If

        sDevicesError = ""
        ' GetDevices returns Nothing when the connection or query fails, with the exception text
        ' in sDevicesError if the query threw, and an empty list for an empty table; both become
        ' an empty list here, so loading carries on with no devices rather than stopping.
        colDevices = GetDevices(sDevicesError)

        If colDevices Is Nothing Then
            colDevices = New List(Of DeviceClass)
        End If

        If colDevices.Count = 0 Then
            WriteMon("Warning", "Configuration database has no devices in it: " & emessage)
        End If

        'API sends complete list of devices request to plug-ins for those who are listening
        DV_Request(Classes.DeviceList_Request.LDV_Complete_Refresh, "")

        WriteMon("Database", "Loading Devices...")
        Try
            cnt = 0

            Dim bBadDevice(255) As Boolean
            For i = 0 To 254
                bBadDevice(i) = False
            Next

            ' The whole device loop shares one Try: an exception from any device aborts the load
            ' and returns False, while a device that DV_Request rejects is only logged and the
            ' loop goes on.
            For Each dev In colDevices
                If Not dev Is Nothing Then
                    cnt += 1
                    ' Devices without a positive reference are logged and skipped but have already
                    ' been counted, so with 10 rows of which one has reference 0 the summary still
                    ' reports 10 devices loaded while only 9 reach DV_Request.
                    If dev.HSRef < 1 Then
                        WriteMon("Error", "Bad device found in database - reference is null. ")
                    Else
                        sFieldName = "dv.name"
                        ' sFieldName records the step so the catch below can name it; an empty
                        ' device name is replaced before the device is handed over.
                        If StringIsNullOrEmpty(dev.HSName) Then
                            dev.HSName = "no name in config"
                        End If
                        ' bOK only decides whether an error is logged; a device that fails this
                        ' phase stays in the total reported below.
                        Dim bOK = DV_Request(Classes.DeviceList_Request.LDV_Load_Phase_1, dev)
                        If (Not bOK) Then
                            WriteMon("Error", "Device " & DeviceName(dev) & " encountered an error being loaded from the database.  Check the log for additional details if available.")
                        End If

                    End If
                End If
            Next
            WriteMon(sTaskName, cnt.ToString & " total devices loaded.")

        Catch ex As Exception
            WriteMon(sTaskName, "Exception error loading devices (" & sFieldName & "): " & ex.Message)
            LoadConfig_HSD = False
            Exit Function
        End Try
        ' All events are removed from EventManager before groups and events are read, so the
        ' events from this file are not added on top of an earlier set.
        EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()

        WriteMon(sTaskName, "Loading Event Groups...")
        Try
            Dim objEventGroups = GetEventGroups()
            ' Groups are passed on only when at least one was read; GetEventGroups returns Nothing
            ' for an empty table or an error, and in either case DBSetGroups is not called.
            If Not objEventGroups Is Nothing AndAlso objEventGroups.Count > 0 Then EventManager.DBSetGroups(objEventGroups)
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading EVENT GROUP data: " & ex.Message)
            Return False
        End Try

        'need to load up the devices before the triggers are restored and their convert to value as devices are checked.
        WriteMon(sTaskName, "Loading Events...")
        Try

            ' GetEvents returns Nothing both for an empty Events table and for a failed read;
            ' either way the event loop and the orphan-group step are skipped and the load
            ' continues with 0 events.
            colEvents = GetEvents()
            cnt = 0
            Dim bTest As Boolean
            Dim bOrphanFoundWithBadEvRef As Boolean
            Dim WorkingTriggers() As EvTrig_BASE
            Dim ObjectRecTriggers As EvTrig_BASE

            If Not colEvents Is Nothing AndAlso colEvents.Count >= 1 Then

                Dim sEventName As String = ""

                ' Each event has its own Try, so an exception is logged with the event's name and
                ' the next event is tried; cnt was already incremented, so the final total
                ' includes events that failed here.
                For Each evClass In colEvents
                    Try
                        If evClass IsNot Nothing Then
                            cnt += 1
                            bTest = True

                            bOrphanFoundWithBadEvRef = False
                            ' A reference below 1, or one that CheckEvRefUnused rejects, is
                            ' replaced from GenEvRef. Traced: evRef 0 gets a new reference and
                            ' bTest stays True, so the warning below is written; evRef 5 rejected
                            ' by CheckEvRefUnused gets a new reference with
                            ' bOrphanFoundWithBadEvRef set, so no warning; evRef 5 accepted keeps
                            ' its value and clears bTest.
                            If evClass.evRef < 1 Then
                                evClass.evRef = EventManager.GenEvRef()
                            Else
                                If Not CheckEvRefUnused(evClass.evRef) Then
                                    evClass.evRef = EventManager.GenEvRef()
                                    bOrphanFoundWithBadEvRef = True
                                Else
                                    bTest = False 'this is correct, don't generate a warning message.
                                End If
                            End If
                            sFieldName = "ev.Recurring_Last"

                            sEventName = evClass.Name

                            'older implementations allowed the user to override the interval without changing the time of the event.  This breaks the last and next times.
                            'All RI_Request events update the interval and last is unchanged.  RE_Request will alter the interval if the delay is more than 1 second, assumes a time change.
                            'This code will detect and move older values for recurring interval and update all events so that the intervals are saved as independent of the last time it was changed.
                            'If a legitimate 2 seconds or less interval was created before, it will need to be updated.  This tends to be once a minute or less and so is not a concern.
                            For Each trig As EvTrig_BASE In evClass.Triggers.GetAllOf(TRIGGER_TYPE.et_Recurring)
                                ' Each recurring trigger whose mvarRI still holds a positive
                                ' interval has it moved into RecurringInterval and mvarRI zeroed,
                                ' so mvarRI of 90 seconds gives RecurringInterval 90 seconds and
                                ' mvarRI 0, and a later load finds nothing left to move.
                                Dim tC As EvTrig_RECURRING = Nothing
                                If trig IsNot Nothing AndAlso trig.TriggerType = TRIGGER_TYPE.et_Recurring Then
                                    Try
                                        tC = DirectCast(trig, EvTrig_RECURRING)
                                    Catch ex As Exception
                                        tC = Nothing
                                    End Try
                                    If tC IsNot Nothing AndAlso tC.mvarRI.TotalSeconds > 0 Then
                                        'yep - it happens.
                                        tC.RecurringInterval = tC.mvarRI
                                        tC.mvarRI = New TimeSpan(0)
                                    End If
                                End If
                            Next

                            ' The same move is applied to recurring conditions held in the event's
                            ' group; a group shared by several events is visited once per event,
                            ' but after the first visit its mvarRI is already zero.
                            If evClass.EvGroup IsNot Nothing AndAlso evClass.EvGroup.GlobalConditions IsNot Nothing Then
                                For Each grT As EvTrig_BASE In evClass.EvGroup.GlobalConditions.GetAllOf(TRIGGER_TYPE.et_Recurring)
                                    Dim tC As EvTrig_RECURRING = Nothing
                                    If grT IsNot Nothing AndAlso grT.TriggerType = TRIGGER_TYPE.et_Recurring Then
                                        Try
                                            tC = DirectCast(grT, EvTrig_RECURRING)
                                        Catch ex As Exception
                                            tC = Nothing
                                        End Try
                                        If tC IsNot Nothing AndAlso tC.mvarRI.TotalSeconds > 0 Then
                                            'yep - it happens.
                                            tC.RecurringInterval = tC.mvarRI
                                            tC.mvarRI = New TimeSpan(0)
                                        End If
                                    End If
                                Next

                            End If

                            ' A recurring trigger whose last-run time is the empty date value gets
                            ' the current time, so its interval is counted from this load.
                            WorkingTriggers = evClass.Triggers.GetAll
                            For Each ObjectRecTriggers In WorkingTriggers
                                If ObjectRecTriggers IsNot Nothing Then
                                    If ObjectRecTriggers.TriggerType = TRIGGER_TYPE.et_Recurring Then
                                        Dim tC As EvTrig_RECURRING = Nothing
                                        Try
                                            tC = DirectCast(ObjectRecTriggers, EvTrig_RECURRING)
                                        Catch ex As Exception
                                            tC = Nothing
                                        End Try
                                        If tC IsNot Nothing AndAlso tC.Recurring_Last = Nothing Then
                                            tC.Recurring_Last = Now
                                        End If
                                    End If
                                End If
                            Next

                            ' Reached only when the stored reference was below 1: a reference that
                            ' was in use sets the orphan flag and an accepted one clears bTest, so
                            ' neither of those logs this message.
                            If bTest And (Not bOrphanFoundWithBadEvRef) Then
                                'not good.
                                WriteMon(sTaskName, "Error: An event was found with an invalid event reference.  --- Event: " & EventName(evClass))
                            End If
                            ' ConditionalActions is rebuilt from scratch with one entry created
                            ' with -1; when the event has any actions that slot is replaced by
                            ' evClass.Actions, so the list holds exactly one element either way
                            ' before AddEvent sees it.
                            evClass.ConditionalActions = New List(Of clsActionsInEvent)  'clear this anyway before starting.
                            evClass.ConditionalActions.Add(New clsActionsInEvent(-1))
                            If evClass.Actions.Count > 0 Then evClass.ConditionalActions(0) = evClass.Actions
                            ' The event is added with its checked reference and rebuilt
                            ' ConditionalActions; an exception from AddEvent is caught by the
                            ' per-event handler, so the event is skipped and loading goes on.
                            EventManager.AddEvent(evClass, True)
                        End If
                    Catch ex As Exception
                        WriteMon(sTaskName, "Exception error loading event named " & sEventName & ": " & ex.Message)
                    End Try
                Next

                Try
                    ' Runs only after every event has been added and only when at least one event
                    ' was read; a failure here abandons the load and returns False.
                    EventManager.RemoveOrphanGroups()
                Catch ex As Exception
                    WriteMon("LoadConfigDB", "Exception error loading secondary EVENT GROUP data: " & ex.Message)
                    LoadConfig_HSD = False
                    Exit Function
                End Try
            End If

            WriteMon(sTaskName, cnt.ToString & " total events loaded.")

        Catch ex As Exception
            WriteMon(sTaskName, "Exception error loading events (" & sFieldName & "): " & ex.Message)
            LoadConfig_HSD = False
            Exit Function
        End Try

        'With the events completed, get ready to start reading the timers and counters that are used by the event triggers.
        WriteMon(sTaskName, "Loading COUNTERS...")
        Try
            Dim objCounters As clsCOUNTER() = Nothing
            objCounters = GetAllCounters()
            ' Counter and timer loads each abort the whole load with False on an exception,
            ' leaving DBLoaded False even though devices and events are already in place; an empty
            ' or missing table just skips the DBSet call.
            If Not objCounters Is Nothing AndAlso objCounters.Count > 0 Then EventManager.DBSetCounters(objCounters)
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading COUNTER data: " & ex.Message)
            Return False
        End Try
        WriteMon(sTaskName, "Loading TIMERS...")
        Try
            Dim objTimers As clsTIMER() = Nothing
            objTimers = GetAllTimers()
            If Not objTimers Is Nothing AndAlso objTimers.Count > 0 Then EventManager.DBSetTimers(objTimers)
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading TIMER data: " & ex.Message)
            Return False
        End Try

        DBLoaded = True

        Return True

    End Function

    ''' <summary>
    ''' Opens the given file read-only and runs SQLite's integrity check. Only the first result row
    ''' is examined, and the file passes when that row's text contains "ok" (case-sensitive). No
    ''' rows, any other first row, a failed open or an exception all count as failure.
    ''' </summary>
    Friend Function Has_DB_Integrity(ByVal sFile As String) As Boolean
        Dim intOK = True
        Dim tmp As String = ""

        Dim CheckIntegrity As Boolean = True
        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        ' The explicit file name lets the check run before SetDB has been called; LoadConfig_HSD
        ' checks File.Exists first, since this open would otherwise create the file.
        DBG = GetConnectionADODB(DBOpenMode.Read, sFile)
        If DBG Is Nothing Then
            Return False
        End If

        Try
            SQLC = DBG.CreateCommand
            SQLC.CommandText = "PRAGMA integrity_check"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                While SQLreader.Read
                    tmp = SQLreader.GetString(0)
                    ' intOK is an inferred Boolean holding True, so this compares True with the
                    ' result of Contains and is true exactly when the row contains "ok"; both
                    ' branches leave the loop after the first row.
                    If intOK = tmp.Contains("ok") Then
                        'good here
                        CheckIntegrity = True
                        Exit While
                    End If
                    CheckIntegrity = False
                    Exit While
                End While
                SQLreader.Close()
            Else
                CheckIntegrity = False
                Exit Try
            End If
        Catch ex As Exception
            CheckIntegrity = False
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try
        Return CheckIntegrity
    End Function

    ''' <summary>
    ''' A crude way to tell that the database files a valid and up to date.
    ''' </summary>
    ''' <param name="InvalidDatabase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer
        Dim intDBVer As Integer = -1
        Dim SQLreader As SQLiteDataReader = Nothing

        ' InvalidDatabase stays True unless a database_version column is actually read, so a
        ' missing Control row, a missing column, a failed open and an exception all report an
        ' invalid database, each returning -1.
        InvalidDatabase = True

        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing


        ' No file name is given, so this reads mDBFileName and depends on SetDB having been
        ' called.
        DBG = GetConnectionADODB(DBOpenMode.Read)
        If DBG Is Nothing Then
            Return -1
        End If

        Try
            SQLC = DBG.CreateCommand
            SQLC.CommandText = "select * from Control WHERE ID = 1"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                While SQLreader.Read
                    For i As Integer = 0 To SQLreader.FieldCount - 1
                        ' Columns are matched by name, ignoring case, not by position; if the
                        ' query returned several rows, the value from the last one read would be
                        ' the result.
                        If SQLreader.GetName(i).ToLower = "database_version" Then
                            ReadDB(intDBVer, SQLreader, i)
                            InvalidDatabase = False
                            Exit For
                        End If
                    Next
                End While
                SQLreader.Close()
                Return intDBVer
            Else
                SQLreader.Close()
                Return -1
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetDBVersion: " & ex.Message)
            InvalidDatabase = True
            Return -1
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' An explicit path overrides mDBFileName. A failed open is retried 4 times 5 seconds apart,
    ''' then tried once more after a further wait, then Nothing is returned: 6
    ''' attempts and about 25 seconds of waiting at most. The caller must close and dispose the
    ''' connection.
    ''' </summary>
    Private Function GetConnectionADODB(ByVal Mode As DBOpenMode, Optional ByVal sDBFilename As String = "") As SQLiteConnection
        Dim strDBFileName As String = ""
        Dim bReadOnly As Boolean

        ' bReadOnly only matters for an existing file; a missing file is created and opened
        ' read/write whatever mode was asked for.
        If Mode = DBOpenMode.Read Then bReadOnly = True Else bReadOnly = False

        ' An explicit non-empty name wins over mDBFileName; EventAdd and EventUpdate pass an empty
        ' string, so they use the default path.
        If sDBFilename <> "" Then
            strDBFileName = FixPath(sDBFilename)
        Else
            strDBFileName = FixPath(mDBFileName)
        End If

        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetADOConnection: " & strDBFileName, DEBUG_DATABASE)

        Dim DBG As SQLiteConnection = Nothing
        Dim DBConErrorRetryCount As Integer
        Dim bForcedJournal As Boolean
        Do
            Try
                ' A fresh connection object is made on each pass of the retry loop, so a retry
                ' never reuses the object whose open failed.
                DBG = New SQLiteConnection

                If FileExists(strDBFileName) Then
                    ' The open is logged on the first connection of this instance; the flag is
                    ' then set, so the many reads during one load do not repeat the message.
                    If bWroteDBName = False Or (gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "") Then
                        WriteMon("Database", "Opening (Mode=" & IIf(bReadOnly = True, "Read Only", "Read/Write") & ") up HomeSeer database " & strDBFileName)
                        bWroteDBName = True
                    End If

                    Try
                        ' Open failures on an existing file are the only ones retried; the retry
                        ' counter and flag are local, so each call gets its own full set of
                        ' attempts.
                        DBG.ConnectionString = GetConnectString(strDBFileName, bReadOnly)
                        DBG.Open()
                    Catch ex As Exception
                        If DBConErrorRetryCount < 4 Then
                            WriteMon("Warning", "Database failed to open, waiting then retrying..." & ex.Message)
                            Threading.Thread.Sleep(5000)
                            DBConErrorRetryCount += 1
                            Continue Do
                        End If
                        ' The extra wait happens at most once per call, only after all 4
                        ' retries have failed.
                        If bForcedJournal = False Then
                            ' the rollback journal is kept so SQLite can recover from it; wait once more
                            Threading.Thread.Sleep(5000)
                            bForcedJournal = True
                            Continue Do
                        End If
                        WriteMon("Error", "Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message)
                        Return Nothing
                    End Try

                    Return DBG
                Else
                    'no database here
                    Try
                        ' A missing file is created, together with its folder, and opened
                        ' read/write even when Read was requested, so a read on a wrong path
                        ' leaves a new empty database behind; this branch has no retries and
                        ' returns Nothing on any failure.
                        DBG.ConnectionString = GetConnectString(strDBFileName, False)
                        Dim DBPth As String = IO.Path.GetDirectoryName(strDBFileName)
                        If (Not IO.Directory.Exists(DBPth)) Then IO.Directory.CreateDirectory(DBPth)
                        SQLiteConnection.CreateFile(strDBFileName)
                        'need to enable full sync mode to support low level ubuntu crash scenarios with file systems like extfs4 that can lose data
                        DBG.Open()
                        Return DBG
                    Catch ex As Exception
                        WriteMon("Error", "Database failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message)
                        Return Nothing
                    End Try

                End If
            Catch ex As Exception
                ' Errors outside the inner opens, such as from creating the connection object or
                ' checking the file, end the call at once with Nothing and no retry.
                WriteMon("Error", "GetConnection error " & ex.Message)
                Return Nothing
            End Try
        Loop

    End Function

    ''' <summary>
    ''' Builds the SQLite connection string with UTF-16 text encoding, synchronous=Full so SQLite
    ''' syncs each commit to disk before reporting it done, and read-only only when asked. An empty
    ''' name is logged and yields an empty string.
    ''' </summary>
    Private Function GetConnectString(ByVal DBFile As String, ByVal bReadOnly As Boolean) As String

        If String.IsNullOrEmpty(DBFile) Then
            WriteMon("Error", "DB Connection string cannot be generated with a null file name.")
            fDEBUG_DATABASE("DB Connection string was called with a null database file name.")
            Return ""
        ElseIf bReadOnly Then
            Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=True"
        Else
            Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=False"
        End If
    End Function

    Public Function GetDB() As String
        Return mDBFileName
    End Function

    ''' <summary>
    ''' The stored path is normalised here, and GetConnectionADODB normalises it again before each
    ''' open.
    ''' </summary>
    Public Sub SetDB(ByVal sDatapath As String)
        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("SetDB(" & sDatapath & ")", DEBUG_DATABASE)
        mDBFileName = FixPath(sDatapath)
    End Sub

    Private Function FileExists(ByVal fpath As String) As Boolean
        If IO.File.Exists(FixPath(fpath)) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Created on first use by SQLReader_Device; holds the database reference of each device row
    ''' whose object data failed to decode, and as a List it may hold the same reference more than
    ''' once.
    ''' </summary>
    Friend BadDevices As List(Of Integer) 'this is a list of the bad devices which where not resaved to the database a second time.

    ''' <summary>
    ''' Rebuilds a device from the older key/value store: each key in the store is copied onto the
    ''' matching property of a new DeviceClass. A store with no key list or fewer than 8 keys is
    ''' rejected with Nothing; unknown keys are logged and skipped, and a key whose value cannot be
    ''' assigned is logged as data loss while the remaining keys are still copied.
    ''' </summary>
    Private Function DBStoreToDevice(ByRef DBS As clsDBStore) As DeviceClass
        If DBS Is Nothing Then Return Nothing
        Dim key As String = ""
        Dim DV As DeviceClass = New DeviceClass

        'V1 properties ----------------------------------------------------------
        Try
            key = "(DBStore Keys)"
            Dim DBSKeys = DBS.GetNamedKeys
            If DBSKeys Is Nothing Then
                WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                Return Nothing
            End If
            If DBSKeys.Length < 8 Then
                WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & DBSKeys.Length.ToString & ")")
                fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & DBSKeys.Length.ToString & ")")
                Return Nothing
            End If
            For Each key In DBSKeys
                Try
                    ' Both sides are lower-cased, so a stored key "hsref" or "HSREF" lands on
                    ' HSRef. Keys are handled in the store's order, so a data-loss message carries
                    ' the reference only when HSRef came before the failing key.
                    Select Case key.ToLower
                        Case "HSRef".ToLower : DV.HSRef = DBS.GetNamed(key)
                        Case "HSName".ToLower : DV.HSName = DBS.GetNamed(key)
                        Case "HSAddress".ToLower : DV.HSAddress = DBS.GetNamed(key)
                        Case "HSCode".ToLower : DV.HSCode = DBS.GetNamed(key)
                        Case "HSInterface".ToLower : DV.HSInterface = DBS.GetNamed(key)
                        Case "HSInterfaceInstance".ToLower : DV.HSInterfaceInstance = DBS.GetNamed(key)
                        Case "HSLocation".ToLower : DV.HSLocation = DBS.GetNamed(key)
                        Case "HSLocation2".ToLower : DV.HSLocation2 = DBS.GetNamed(key)
                        Case "Misc".ToLower : DV.Misc = DBS.GetNamed(key)
                        Case "HSPlugExtraData".ToLower : DV.HSPlugExtraData = DirectCast(DBS.GetNamed(key), clsPlugExtraData)
                        Case "HSAdditionalDisplayData".ToLower : DV.HSAdditionalDisplayData = DirectCast(DBS.GetNamed(key), String())
                        Case "HSAssociatedDevices".ToLower
                            ' Only positive references are added, so a stored array of 12, 0, -3
                            ' and 40 associates the device with 12 and 40; an empty or missing
                            ' array adds nothing.
                            Dim tst() As Integer = DirectCast(DBS.GetNamed(key), Integer())
                            If Not tst Is Nothing AndAlso tst.Length > 0 Then
                                For Each tmp In tst
                                    If tmp > 0 Then DV.HSAssociatedDevice_Add(tmp)
                                Next
                            End If
                        Case "HSAttention".ToLower : DV.HSAttention = DBS.GetNamed(key)
                        Case "HSButtons".ToLower : DV.HSButtons = DBS.GetNamed(key)
                        Case "HSCan_Dim".ToLower : DV.HSCan_Dim = DBS.GetNamed(key)
                        Case "HSDevice_Type_String".ToLower : DV.HSDevice_Type_String = DBS.GetNamed(key)
                        Case "HSDeviceType".ToLower : DV.HSDeviceType = DirectCast(DBS.GetNamed(key), DeviceTypeInfo)
                        Case "HSdevString".ToLower : DV.HSdevString = DBS.GetNamed(key)
                        Case "HSdevValue".ToLower : DV.HSdevValue = DBS.GetNamed(key)
                        Case "HSImage".ToLower : DV.HSImage = DBS.GetNamed(key)
                        Case "HSImageLarge".ToLower : DV.HSImageLarge = DBS.GetNamed(key)
                        Case "HSLast_Change".ToLower : DV.HSLast_Change = DBS.GetNamed(key)
                        Case "HSRelationship".ToLower : DV.HSRelationship = DBS.GetNamed(key)
                        Case "HSScaleText".ToLower : DV.HSScaleText = DBS.GetNamed(key)
                        Case "HSScriptFunc".ToLower : DV.HSScriptFunc = DBS.GetNamed(key)
                        Case "HSScriptName".ToLower : DV.HSScriptName = DBS.GetNamed(key)
                        Case "HSStatus_Support".ToLower : DV.HSStatus_Support = DBS.GetNamed(key)
                        Case "HSStringSelected".ToLower : DV.HSStringSelected = DBS.GetNamed(key)
                        Case "HSUserNote".ToLower : DV.HSUserNote = DBS.GetNamed(key)
                        Case "HSUserAccess".ToLower : DV.HSUserAccess = DBS.GetNamed(key)
                        Case "ButtonScripts".ToLower : DV.ButtonScripts = DBS.GetNamed(key)
                        Case "InvalidValue".ToLower : DV.InvalidValue = DBS.GetNamed(key)
                        Case "NEW_InvalidValue".ToLower : DV.NEW_InvalidValue = DBS.GetNamed(key)
                        Case "NewDevString".ToLower : DV.NewDevString = DBS.GetNamed(key)
                        Case "NewDevValue".ToLower : DV.NewDevValue = DBS.GetNamed(key)
                        Case "SettingChanged_Time".ToLower : DV.SettingChanged_Time = DBS.GetNamed(key)
                        Case "VGPairs".ToLower : DV.VGPairs = DirectCast(DBS.GetNamed(key), clsVGPairs)
                        Case "VSPairs".ToLower : DV.VSPairs = DirectCast(DBS.GetNamed(key), clsVSPairs)
                        Case "HSLinkedDevice".ToLower : DV.HSLinkedDevice = DBS.GetNamed(key)
                        Case "HSVoiceCommand".ToLower : DV.HSVoiceCommand = DBS.GetNamed(key)
                        Case Else
                            WriteMon("Warning", "Unhandled data object in DBStore will NOT be moved into the device: " & key)
                            fDEBUG_DATABASE("Unhandled data object in DBStore will NOT be moved into the device: " & key)
                    End Select
                Catch ex As Exception
                    If Not DV Is Nothing AndAlso DV.HSRef > 0 Then
                        WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ref=" & DV.HSRef.ToString & ", Ex=" & ex.Message)
                        fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ref=" & DV.HSRef.ToString & ", Ex=" & ex.Message)
                    Else
                        WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ex=" & ex.Message)
                        fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ex=" & ex.Message)
                    End If
                End Try
            Next
        Catch ex6 As Exception
            ' This outer handler covers failures outside the per-key handler, such as reading the
            ' key list; the partly built device is then discarded and Nothing returned.
            fDEBUG_DATABASE("Exception putting critical information (" & key & ") into DBStore object: " & ex6.Message)
            WriteMon("Error", "Exception putting critical information (" & key & ") into DBStore object: " & ex6.Message)
            Return Nothing
        End Try 'V1 properties completed ----------------------------------------------------------
        Return DV
    End Function

    ''' <summary>
    ''' Same mapping as DBStoreToDevice for the newer store format, except for plug-in extra data,
    ''' whose handling depends on ObjectVer, the object_version SQLReader_Device stores just before
    ''' calling here; ObjectVer must therefore already hold the current row's version when this
    ''' runs.
    ''' </summary>
    Private Function DBStoreToDeviceV2(ByRef DBS As clsDBStoreV2) As DeviceClass
        If DBS Is Nothing Then Return Nothing
        Dim key As String = ""
        Dim DV As DeviceClass = New DeviceClass
        'V1 properties ----------------------------------------------------------
        Try
            key = "(DBStore Keys)"
            Dim DBSKeys = DBS.GetNamedKeys
            If DBSKeys Is Nothing Then
                WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object has no keys (Nothing)")
                Return Nothing
            End If
            If DBSKeys.Length < 8 Then
                WriteMon("Error", "A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & DBSKeys.Length.ToString & ")")
                fDEBUG_DATABASE("A Device could not be restored from a DBStore object because the DBStore object appears invalid (Count=" & DBSKeys.Length.ToString & ")")
                Return Nothing
            End If
            For Each key In DBSKeys
                Try
                    Select Case key.ToLower
                        Case "HSRef".ToLower : DV.HSRef = DBS.GetNamed(key)
                        Case "HSName".ToLower : DV.HSName = DBS.GetNamed(key)
                        Case "HSAddress".ToLower : DV.HSAddress = DBS.GetNamed(key)
                        Case "HSCode".ToLower : DV.HSCode = DBS.GetNamed(key)
                        Case "HSInterface".ToLower : DV.HSInterface = DBS.GetNamed(key)
                        Case "HSInterfaceInstance".ToLower : DV.HSInterfaceInstance = DBS.GetNamed(key)
                        Case "HSLocation".ToLower : DV.HSLocation = DBS.GetNamed(key)
                        Case "HSLocation2".ToLower : DV.HSLocation2 = DBS.GetNamed(key)
                        Case "Misc".ToLower : DV.Misc = DBS.GetNamed(key)
                        Case "HSPlugExtraData".ToLower
                            ' Above 100 the extra data was stored in the V2 type, so its named and
                            ' unnamed entries are copied one by one into the device's own
                            ' extra-data object instead of replacing it; at 100 or below the
                            ' stored object is cast to the older type and assigned directly.
                            If ObjectVer > 100 Then
                                Dim cX As clsPlugExtraDataV2 = DirectCast(DBS.GetNamed(key), clsPlugExtraDataV2)
                                If Not cX Is Nothing Then
                                    Dim keys As String() = cX.GetNamedKeys
                                    If Not keys Is Nothing Then
                                        ' Both lists are cleared only when the named key list
                                        ' exists; the unnamed values below are appended
                                        ' regardless, so a V2 object with no named keys adds its
                                        ' unnamed values to whatever the device already held.
                                        DV.HSPlugExtraData.ClearAllNamed(True)
                                        DV.HSPlugExtraData.ClearAllUnNamed(True)
                                        For i As Integer = 0 To keys.Count - 1
                                            DV.HSPlugExtraData.AddNamed(keys(i), cX.GetNamed(keys(i)))
                                        Next
                                    End If
                                    Dim vals As Object() = cX.GetAllUnNamed
                                    If Not vals Is Nothing Then
                                        For i As Integer = 0 To vals.Count - 1
                                            DV.HSPlugExtraData.AddUnNamed(vals(i))
                                        Next
                                    End If
                                End If
                            Else
                                DV.HSPlugExtraData = DirectCast(DBS.GetNamed(key), clsPlugExtraData)
                            End If
                        Case "HSAdditionalDisplayData".ToLower : DV.HSAdditionalDisplayData = DirectCast(DBS.GetNamed(key), String())
                        Case "HSAssociatedDevices".ToLower
                            Dim tst() As Integer = DirectCast(DBS.GetNamed(key), Integer())
                            If Not tst Is Nothing AndAlso tst.Length > 0 Then
                                For Each tmp In tst
                                    If tmp > 0 Then DV.HSAssociatedDevice_Add(tmp)
                                Next
                            End If
                        Case "HSAttention".ToLower : DV.HSAttention = DBS.GetNamed(key)
                        Case "HSButtons".ToLower : DV.HSButtons = DBS.GetNamed(key)
                        Case "HSCan_Dim".ToLower : DV.HSCan_Dim = DBS.GetNamed(key)
                        Case "HSDevice_Type_String".ToLower : DV.HSDevice_Type_String = DBS.GetNamed(key)
                        Case "HSDeviceType".ToLower : DV.HSDeviceType = DirectCast(DBS.GetNamed(key), DeviceTypeInfo)
                        Case "HSdevString".ToLower : DV.HSdevString = DBS.GetNamed(key)
                        Case "HSdevValue".ToLower : DV.HSdevValue = DBS.GetNamed(key)
                        Case "HSImage".ToLower : DV.HSImage = DBS.GetNamed(key)
                        Case "HSImageLarge".ToLower : DV.HSImageLarge = DBS.GetNamed(key)
                        Case "HSLast_Change".ToLower : DV.HSLast_Change = DBS.GetNamed(key)
                        Case "HSRelationship".ToLower : DV.HSRelationship = DBS.GetNamed(key)
                        Case "HSScaleText".ToLower : DV.HSScaleText = DBS.GetNamed(key)
                        Case "HSScriptFunc".ToLower : DV.HSScriptFunc = DBS.GetNamed(key)
                        Case "HSScriptName".ToLower : DV.HSScriptName = DBS.GetNamed(key)
                        Case "HSStatus_Support".ToLower : DV.HSStatus_Support = DBS.GetNamed(key)
                        Case "HSStringSelected".ToLower : DV.HSStringSelected = DBS.GetNamed(key)
                        Case "HSUserNote".ToLower : DV.HSUserNote = DBS.GetNamed(key)
                        Case "HSUserAccess".ToLower : DV.HSUserAccess = DBS.GetNamed(key)
                        Case "ButtonScripts".ToLower : DV.ButtonScripts = DBS.GetNamed(key)
                        Case "InvalidValue".ToLower : DV.InvalidValue = DBS.GetNamed(key)
                        Case "NEW_InvalidValue".ToLower : DV.NEW_InvalidValue = DBS.GetNamed(key)
                        Case "NewDevString".ToLower : DV.NewDevString = DBS.GetNamed(key)
                        Case "NewDevValue".ToLower : DV.NewDevValue = DBS.GetNamed(key)
                        Case "SettingChanged_Time".ToLower : DV.SettingChanged_Time = DBS.GetNamed(key)
                        Case "VGPairs".ToLower : DV.VGPairs = DirectCast(DBS.GetNamed(key), clsVGPairs)
                        Case "VSPairs".ToLower : DV.VSPairs = DirectCast(DBS.GetNamed(key), clsVSPairs)
                        Case "HSLinkedDevice".ToLower : DV.HSLinkedDevice = DBS.GetNamed(key)
                        Case "HSVoiceCommand".ToLower : DV.HSVoiceCommand = DBS.GetNamed(key)
                        Case Else
                            WriteMon("Warning", "Unhandled data object in DBStore will NOT be moved into the device: " & key)
                            fDEBUG_DATABASE("Unhandled data object in DBStore will NOT be moved into the device: " & key)
                    End Select
                Catch ex As Exception
                    If Not DV Is Nothing AndAlso DV.HSRef > 0 Then
                        WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ref=" & DV.HSRef.ToString & ", Ex=" & ex.Message)
                        fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ref=" & DV.HSRef.ToString & ", Ex=" & ex.Message)
                    Else
                        WriteMon("Error", "Data loss: Restoring " & key & " from DBStore to device, Ex=" & ex.Message)
                        fDEBUG_DATABASE("Data loss: Restoring " & key & " from DBStore to device, Ex=" & ex.Message)
                    End If
                End Try
            Next
        Catch ex6 As Exception
            fDEBUG_DATABASE("Exception putting critical information (" & key & ") into DBStore object: " & ex6.Message)
            WriteMon("Error", "Exception putting critical information (" & key & ") into DBStore object: " & ex6.Message)
            Return Nothing
        End Try 'V1 properties completed ----------------------------------------------------------
        Return DV
    End Function

    Private colDeviceReSave As New List(Of DeviceClass)

    ''' <summary>
    ''' Last object_version read by SQLReader_Device, shared with DBStoreToDeviceV2 to choose the
    ''' extra-data format; it is updated only when a row has an object_version column, so otherwise
    ''' it keeps the previous row's value.
    ''' </summary>
    Private ObjectVer As Double = 0
    ''' <summary>
    ''' Reads every Devices row through SQLReader_Device and returns the decoded devices; rows that
    ''' fail are only written to the debug log. The result is an empty list for an empty table, and
    ''' Nothing when the connection cannot be opened or the query throws, in which case emessage
    ''' gets the exception text.
    ''' </summary>
    Private Function GetDevices(ByRef emessage As String) As List(Of DeviceClass)
        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetDevices", DEBUG_DATABASE)
        Dim DV As DeviceClass = Nothing
        Dim DeviceList As New List(Of DeviceClass)
        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        DBG = GetConnectionADODB(DBOpenMode.Read)
        If DBG Is Nothing Then
            Return Nothing
        End If

        Try
            SQLC = DBG.CreateCommand
            SQLC.CommandText = "select * from Devices"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                While SQLreader.Read
                    If SQLReader_Device(DV, SQLreader) Then
                        If Not DV Is Nothing Then
                            DeviceList.Add(DV)
                        End If
                    Else
                        'need a way to report the error
                        Try
                            fDEBUG_DATABASE("Error reading DEVICES row at depth " & SQLreader.Depth.ToString)
                        Catch : End Try
                    End If
                End While
                SQLreader.Close()
                Return DeviceList
            Else
                SQLreader.Close()
                Return DeviceList
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetDevices: " & ex.Message)
            emessage = ex.Message
            Return Nothing
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Keyed by event reference with the reference as value; a SortedList rejects a duplicate key
    ''' and SQLReader_Event swallows that error, so each failed reference is listed once.
    ''' </summary>
    Public BadEventsList As New SortedList
    ''' <summary>
    ''' Events that SQLReader_Event found stored in another version or whose plug-in trigger names
    ''' it rewrote; an event meeting both conditions is added twice.
    ''' </summary>
    Private colEventReSave As New List(Of EventClass)
    ''' <summary>
    ''' Decodes the current row into dvRet in three column scans: the first fills a scratch
    ''' DeviceClass with reference, name and locations for messages, the second reads object_version
    ''' to choose the decoder, and the third deserializes object_data. Returns True with dvRet set
    ''' on success; when deserialization fails it returns False and, if the row's reference is
    ''' positive, adds that reference to BadDevices.
    ''' </summary>
    Private Function SQLReader_Device(ByRef dvRet As DeviceClass, ByRef SQLreader As SQLiteDataReader) As Boolean
        'On Entry file the file is open and in order.
        'On Exit file it is open, in order and has a partial record read onto the line.
        Dim dbID As String
        Dim DBVer As Double
        Dim DeviceDBRef As Integer

        Try

            ' Created lazily so the first failed device can be recorded even if the list was never
            ' set up.
            If BadDevices Is Nothing Then BadDevices = New List(Of Integer)

            'Load all of the non-object data for this Device and then decode the object data
            dvRet = New DeviceClass
            Dim sDeviceName As String = "(Unknown)"
            Dim dbObject As Byte() = Nothing
            Dim D1 As New Scheduler.Classes.DeviceClass

            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "ref" : ReadDB(D1.HSRef, SQLreader, i)
                        DeviceDBRef = D1.HSRef
                    Case "name" : ReadDB(D1.HSName, SQLreader, i) : dbID = D1.HSName
                    Case "location" : ReadDB(D1.HSLocation, SQLreader, i) : dbID = D1.HSLocation
                    Case "location2" : ReadDB(D1.HSLocation2, SQLreader, i) : dbID = D1.HSLocation2
                End Select
            Next

            Dim bObjectDataIsSerialized = False
            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "object_version" : ReadDB(DBVer, SQLreader, i)
                        ' Above 99 the blob is a serialized wrapper store rather than a device; at
                        ' 99 or below the version is compared with the current DeviceClass version
                        ' and a mismatch only warns, the row is still decoded. For example 101
                        ' selects the V2 store, 100 the older store, and a plain version equal to
                        ' the class version decodes without a message.
                        If DBVer > 99 Then
                            'this has a serialized version number inside the object and so is NOT version zero
                            'ignore this field because it is NOT part of the Device object.
                            bObjectDataIsSerialized = True
                        ElseIf DBVer <> D1.Version Then
                            Try
                                sDeviceName = "Ref=" & D1.HSRef.ToString & ", Name=" & D1.HSName & ", Location/2=" & D1.HSLocation & "/" & D1.HSLocation2
                            Catch ex As Exception
                                sDeviceName = "(Unknown)"
                            End Try
                            fDEBUG_DATABASE("There is a device with an unsupported version in the database - it MAY NOT be loaded! Device: " & sDeviceName)
                            WriteMon("Warning", "There is a device with an unexpected version in the database - if you are updating, it should load ok, if you are downgrading it may not be loaded: " & sDeviceName, "#FF0000", 0, "SQLReader_Device")
                        End If
                        ' Saved in the shared field before the blob is decoded, because
                        ' DBStoreToDeviceV2 reads it from there instead of receiving it as a
                        ' parameter.
                        ObjectVer = DBVer
                        Exit For 'we have all of the data we need here, ready to unpack this record.
                End Select
            Next

            dvRet = New DeviceClass

            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    ' A missing or empty blob fails the row without adding its reference to
                    ' BadDevices, unlike a blob that fails to decode.
                    Case "object_data"
                        ReadDB(dbObject, SQLreader, i)
                        If dbObject Is Nothing Then dvRet = Nothing : Return False 'failed to read
                        If dbObject.Length < 1 Then dvRet = Nothing : Return False 'failed to read
                        Try
                            If bObjectDataIsSerialized Then
                                'there is a serialized version insize the dbObject array. that overrides all
                                'use the version stored inbetween the OBJDBVer = 999 values.
                                If ObjectVer > 100 Then
                                    'unwrap DeviceV2 object
                                    Dim dbs2 As clsDBStoreV2 = Nothing
                                    ' The blob is deserialized into a V2 store and then converted;
                                    ' if the converter returns Nothing the row fails below without
                                    ' a BadDevices entry.
                                    dbs2 = New clsDBStoreV2
                                    If Not Scheduler.Global_Utils.DeSerializeObject(dbObject, dbs2) Then
                                        WriteMon("Warning", "Unable to load device-1 " & D1.HSName)
                                        If DeviceDBRef > 0 Then
                                            Try
                                                BadDevices.Add(DeviceDBRef)
                                            Catch : End Try
                                        End If
                                        Return False
                                    End If
                                    'convert to newer
                                    dvRet = DBStoreToDeviceV2(dbs2)
                                Else
                                    Dim dbs As clsDBStore = Nothing
                                    dbs = New clsDBStore
                                    If Not Scheduler.Global_Utils.DeSerializeObject(dbObject, dbs) Then
                                        WriteMon("Warning", "Unable to load device-2 " & D1.HSName)
                                        If DeviceDBRef > 0 Then
                                            Try
                                                BadDevices.Add(DeviceDBRef)
                                            Catch : End Try
                                        End If
                                        Return False
                                    End If
                                    'convert to newer
                                    dvRet = DBStoreToDevice(dbs)
                                End If
                                If dvRet Is Nothing Then
                                    Return False
                                End If
                            Else
                                'UNIVERSAL OBJECT DATA - this is the new method.
                                If Not Scheduler.Global_Utils.DeSerializeObject(dbObject, dvRet) Then
                                    WriteMon("Warning", "Unable to load device-3 " & D1.HSName)
                                    If DeviceDBRef > 0 Then
                                        Try
                                            BadDevices.Add(DeviceDBRef)
                                        Catch : End Try
                                    End If
                                    Return False
                                End If
                            End If
                            Exit For
                        Catch ex As Exception
                            'clean up the values which failed to load - otherwise they end up in the database and ALWAYS cause a database read error until fixed.
                            If bObjectDataIsSerialized Then
                                fDEBUG_DATABASE("Exception deserializing a device from DBStore object - it will NOT be loaded! Device: " & sDeviceName & ", Ex=" & ex.Message)
                                WriteMon("Error", "Exception deserializing a device from DBStore object - it will NOT be loaded! Device: " & sDeviceName & " Ref:" & DeviceDBRef.ToString, "#FF0000", 0, "SQLReader_Device")
                            Else
                                fDEBUG_DATABASE("Exception deserializing a device - it will NOT be loaded! Device: " & sDeviceName & ", Ex=" & ex.Message)
                                WriteMon("Error", "Exception deserializing a device from the database - it will NOT be loaded! Device: " & sDeviceName & " Ref:" & DeviceDBRef.ToString, "#FF0000", 0, "SQLReader_Device")
                            End If
                            'dvRet should be nothing now unless it never succeeded in reading. if some of it worked, do a final clean up
                            dvRet = Nothing
                            If DeviceDBRef > 0 Then
                                Try
                                    BadDevices.Add(DeviceDBRef)
                                Catch : End Try
                            End If
                            Return False
                        End Try
                End Select
            Next

            'For device versions 0 to 99 - older device types, check to see if they get resaved automatically.
            If DBVer <> dvRet.Version AndAlso DBVer < 101 Then
                ' Only unserialized rows and wrapper rows up to 100 are queued, and only when
                ' their version differs from the decoded device's: a row at 101 or above is never
                ' queued here, while a row at 100 is queued whenever the current device version is
                ' not 100.
                If colDeviceReSave Is Nothing Then colDeviceReSave = New List(Of DeviceClass)
                colDeviceReSave.Add(dvRet)
            End If

            Return True

        Catch ex As Exception
            fDEBUG_DATABASE("Exception in SQLReader for Device Record: " & ex.Message)
            dvRet = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes each event through EventAddUpdate and keeps going after a failure, logging it; the
    ''' result is False if any event failed or an exception occurred, True for an empty list, and
    ''' False for Nothing.
    ''' </summary>
    Private Function SaveEvents(ByRef colEvents As List(Of EventClass)) As Boolean
        Dim EventSaved As Boolean
        If colEvents Is Nothing Then Return False
        If colEvents.Count < 1 Then Return True
        'if any fail, we need this to flag it.
        EventSaved = True
        Try
            'setup the save command for this event and add it to the list of commands to do.
            'always leave the previous event saved as it is when it is done.  leaving it attached to the connection would trigger a save for each write which would also save the current event.
            For Each ev As EventClass In colEvents
                If Not ev Is Nothing Then
                    If Not EventAddUpdate(ev) Then
                        EventSaved = False
                        fDEBUG_DATABASE("Updating event " & ev.Name & " in the database FAILED.")
                        WriteMon("Database", "ERROR, event " & ev.Name & " failed to be updated or added to the database.")
                    End If
                End If
            Next


            Return EventSaved
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in SaveEvents: " & ex.Message)
            WriteMon("Database", "ERROR, Exception in SaveEvents: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chooses between insert and update by asking EventExistsInDB first, which opens its own read
    ''' connection before the write connection is opened; a lookup error returns False without
    ''' writing. While gPauseSystem is set nothing is written and True is returned.
    ''' </summary>
    Private Function EventAddUpdate(ByRef ev As EventClass) As Boolean
        If ev Is Nothing Then Return False
        fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ")")
        Dim dbExists As enumExistsDB
        If gPauseSystem Then Return True 'ignore this if the database is locked up.
        Try
            dbExists = EventExistsInDB(ev.evRef)
        Catch ex As Exception
            dbExists = enumExistsDB.Error_Occurred
        End Try
        If dbExists = enumExistsDB.No Then
            fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") CALLING ADD")
            Return EventAdd(ev)
        ElseIf dbExists = enumExistsDB.Yes Then
            fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") CALLING UPDATE")
            Return EventUpdate(ev)
        Else
            fDEBUG_DATABASE("EventAddUpdate(evRef=" & ev.evRef.ToString & ") ERROR GETTING EVENT IN THE DATABASE")
            Return False
        End If
    End Function

    ''' <summary>
    ''' Inserts one event row inside a transaction: reference and version are written into the SQL
    ''' text, while name, group, type and the serialized event go in as parameters. The transaction
    ''' is committed only after the insert succeeds; on an earlier return or an exception it is
    ''' disposed uncommitted, so SQLite rolls it back and no partial row is kept.
    ''' </summary>
    Private Function EventAdd(ByRef ev As EventClass) As Boolean
        If ev Is Nothing Then Return False
        fDEBUG_DATABASE("AddEvent(evRef=" & ev.evRef.ToString & ")")
        Dim DBF As String = ""

        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        ' DBF is empty, so the connection uses mDBFileName; opening read/write means a missing
        ' file would be created here.
        DBG = GetConnectionADODB(DBOpenMode.ReadWrite, DBF)

        If DBG Is Nothing Then Return False
        Dim SQLt As SQLiteTransaction = Nothing

        Try
            SQLC = DBG.CreateCommand
            'write it to the database.
            SQLt = DBG.BeginTransaction
            'object data
            Dim paramObject1661 As SQLiteParameter = New SQLiteParameter("@ByteArray")
            Dim ByteArray1661 As Byte() = Nothing
            ' If the event cannot be serialized the method returns before the insert runs; the
            ' Finally block still disposes the open transaction and connection.
            If Not SerializeObject(ev, ByteArray1661) Then Return False
            paramObject1661.DbType = DbType.Binary : paramObject1661.Value = ByteArray1661

            Dim valueString As New System.Text.StringBuilder
            valueString.Append("INSERT INTO [Events] (")
            valueString.Append("[evref],")
            valueString.Append("[name],")
            valueString.Append("[group],")
            valueString.Append("[type],")
            valueString.Append("[object_version],")
            valueString.Append("[object_data]")
            valueString.Append(") VALUES (")
            valueString.Append(ev.evRef.ToString(P) & ",")
            valueString.Append("@name,")
            valueString.Append("@group,")
            valueString.Append("@type,")
            valueString.Append(ev.Version.ToString(P) & ",")
            valueString.Append("@ByteArray")
            valueString.Append(");")

            SQLC.CommandText = valueString.ToString
            SQLC.Parameters.Add(paramObject1661)
            ' If(x, "") turns a Nothing name or group into an empty string, and type gets the same
            ' treatment below, so these three columns receive an empty string rather than NULL.
            SQLC.Parameters.AddWithValue("@name", If(ev.Name, ""))
            If Not ev.EvGroup Is Nothing Then
                SQLC.Parameters.AddWithValue("@group", If(ev.EvGroup.Group, ""))
            Else
                SQLC.Parameters.AddWithValue("@group", "")
            End If
            If Not StringIsNullOrEmpty(ev.sType) Then
                SQLC.Parameters.AddWithValue("@type", ev.sType)
            Else
                SQLC.Parameters.AddWithValue("@type", "")
            End If

            SQLC.ExecuteNonQuery()
            SQLt.Commit()
            Return True

        Catch ex1 As SQLiteException
            WriteMon("Error", "SQL Exception adding event record to the database: " & ex1.Message & ", Code=" & ex1.ErrorCode.ToString & ", Link=" & ex1.HelpLink)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception adding event record to the database: " & ex.Message)
            Return False
        Finally
            If SQLt IsNot Nothing Then SQLt.Dispose()
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing row in a transaction, matched by evref; the reference itself is written
    ''' back with the same value. Success means the statement ran: the number of rows changed is not
    ''' examined, and EventAddUpdate confirms the row exists before choosing this path.
    ''' </summary>
    Private Function EventUpdate(ByRef ev As EventClass) As Boolean
        If ev Is Nothing Then Return False
        fDEBUG_DATABASE("EventUpdate(evRef=" & ev.evRef.ToString & ")")
        Dim DBF As String = ""
        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        DBG = GetConnectionADODB(DBOpenMode.ReadWrite, DBF)
        If DBG Is Nothing Then Return False
        Dim SQLt As SQLiteTransaction = Nothing

        Try
            SQLC = DBG.CreateCommand
            'write it to the database.
            SQLt = DBG.BeginTransaction
            'object data
            Dim paramObject1661 As SQLiteParameter = New SQLiteParameter("@ByteArray")
            Dim ByteArray1661 As Byte() = Nothing
            If Not SerializeObject(ev, ByteArray1661) Then WriteMon("Warning", "Unable to save the event " & ev.Name & " due to an error.") : Return False
            paramObject1661.DbType = DbType.Binary : paramObject1661.Value = ByteArray1661

            Dim valueString As New System.Text.StringBuilder
            valueString.Append("UPDATE [Events] SET ")
            valueString.Append("[evref]=")
            valueString.Append(ev.evRef.ToString(P) & ",")
            valueString.Append("[name]=")
            valueString.Append("@name,")
            valueString.Append("[group]=")
            valueString.Append("@group,")
            valueString.Append("[type]=")
            valueString.Append("@type,")
            valueString.Append("[object_version]=")
            valueString.Append(ev.Version.ToString(P) & ",")
            valueString.Append("[object_data]=@ByteArray")
            valueString.Append(" WHERE [evref]=" & ev.evRef.ToString(P))
            valueString.Append(";")

            SQLC.CommandText = valueString.ToString
            SQLC.Parameters.Add(paramObject1661)
            SQLC.Parameters.AddWithValue("@name", If(ev.Name, ""))
            If Not ev.EvGroup Is Nothing Then SQLC.Parameters.AddWithValue("@group", If(ev.EvGroup.Group, "")) Else SQLC.Parameters.AddWithValue("@group", "")
            If Not StringIsNullOrEmpty(ev.sType) Then
                SQLC.Parameters.AddWithValue("@type", ev.sType)
            Else
                SQLC.Parameters.AddWithValue("@type", "")
            End If

            SQLC.ExecuteNonQuery()
            SQLt.Commit()
            Return True

        Catch ex1 As SQLiteException
            WriteMon("Error", "SQL Exception updating event record in the database: " & ex1.Message & ", Code=" & ex1.ErrorCode.ToString & ", Link=" & ex1.HelpLink)
            Return False
        Catch ex As Exception
            WriteMon("Error", "Exception updating event record in the database: " & ex.Message)
            Return False
        Finally
            If SQLt IsNot Nothing Then SQLt.Dispose()
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads all Events rows through SQLReader_Event, skipping and logging rows that fail. Unlike
    ''' GetDevices, an empty table returns Nothing rather than an empty list.
    ''' </summary>
    Private Function GetEvents() As List(Of EventClass)
        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetEvents", DEBUG_DATABASE)
        Dim ev As EventClass = Nothing
        Dim DbG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing
        Dim EventsList As New List(Of EventClass)

        DbG = GetConnectionADODB(DBOpenMode.Read)
        If DbG Is Nothing Then
            Return Nothing
        End If

        Try
            SQLC = DbG.CreateCommand
            SQLC.CommandText = "select * from Events"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                While SQLreader.Read
                    If SQLReader_Event(ev, SQLreader) Then
                        If Not ev Is Nothing Then
                            EventsList.Add(ev)
                        End If
                    Else
                        'error reading the current line off the file.
                        Try
                            fDEBUG_DATABASE("Error reading EVENTS row at depth " & SQLreader.Depth.ToString)
                        Catch : End Try
                    End If
                End While
                SQLreader.Close()
                Return EventsList
            Else
                SQLreader.Close()
                Return Nothing
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetEvents: " & ex.Message)
            ' When SQLite reports a malformed file partway through, the events read before the
            ' error are returned instead of Nothing, so a partly damaged table still yields what
            ' could be decoded.
            If ex.Message.ToLower.Contains("database disk image is malformed") Then Return EventsList
            Return Nothing
        Finally
            SQLC.Dispose()
            DbG.Close()
            DbG.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetches the single row with this reference and returns the decoded event, or Nothing when
    ''' there is no such row, it cannot be decoded, or the read fails.
    ''' </summary>
    Private Function GetEvent(ByVal evRef As Integer) As EventClass
        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetEvent, evRef=" & evRef.ToString, DEBUG_DATABASE)
        Dim ev As EventClass = Nothing
        Dim DbG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        DbG = GetConnectionADODB(DBOpenMode.Read)
        If DbG Is Nothing Then
            Return Nothing
        End If

        Try
            SQLC = DbG.CreateCommand
            ' The reference is written into the SQL text as a number formatted with P; LIMIT 1
            ' returns at most one row.
            SQLC.CommandText = "SELECT * from Events WHERE evref=" & evRef.ToString(P) & " LIMIT 1"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                While SQLreader.Read
                    If SQLReader_Event(ev, SQLreader) Then
                        If Not ev Is Nothing Then
                            Return ev
                        End If
                    Else
                        fDEBUG_DATABASE("Error reading EVENT from database, evRef=" & evRef.ToString)
                    End If
                End While
                SQLreader.Close()
                Return Nothing
            Else
                SQLreader.Close()
                Return Nothing
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetEvent, evRef=" & evRef.ToString & ": " & ex.Message)
            Return Nothing
        Finally
            SQLC.Dispose()
            DbG.Close()
            DbG.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Decodes the current Events row into evRet: a scratch EventClass first takes reference, name
    ''' and type for messages, object_version is checked against the current EventClass version (a
    ''' mismatch is logged but the row still loads), and object_data is deserialized. Afterwards
    ''' plug-in triggers are rewritten and the event may be queued in colEventReSave.
    ''' </summary>
    Private Function SQLReader_Event(ByRef evRet As EventClass, ByRef SQLreader As SQLiteDataReader) As Boolean
        'On Entry The file is open and in order.
        'On exit, the file is open in order and a partial record has been read in.

        Dim DBVer As Double
        Try

            Dim D1 As New Scheduler.Classes.EventClass
            Dim dbObject As Byte() = Nothing

            D1 = New EventClass 'to help hold the data we do read from the database.

            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "evref" : ReadDB(D1.evRef, SQLreader, i)
                    Case "name" : ReadDB(D1.Name, SQLreader, i)
                    Case "type" : ReadDB(D1.sType, SQLreader, i)
                End Select
            Next

            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "object_version" : Dim sEventName As String
                        Try
                            If Not D1.EvGroup Is Nothing Then sEventName = D1.EvGroup.Group & " " & D1.sType & " " & D1.Name Else sEventName = "(Unknown)"
                        Catch ex As Exception
                            sEventName = "(Unknown)"
                        End Try
                        ReadDB(DBVer, SQLreader, i)
                        If DBVer <> D1.Version Then
                            fDEBUG_DATABASE("There is an Event with an unsupported version in the database - it MAY NOT be loaded! Event: " & sEventName)
                            WriteMon("Error", "There is an Event with an unsupported version in the database - it MAY NOT be loaded! Event: " & sEventName, "#FF0000", 0, "SQLReader_Event")
                        End If
                        Exit For 'we have all of the data we need here, ready to unpack this record.
                End Select
            Next

            evRet = New EventClass

            For i As Integer = 0 To SQLreader.FieldCount - 1
                Select Case SQLreader.GetName(i).ToLower
                    Case "object_data"
                        ReadDB(dbObject, SQLreader, i)
                        If dbObject Is Nothing Then evRet = Nothing : Return False 'failed to read
                        If dbObject.Length < 1 Then evRet = Nothing : Return False 'failed to read
                        Try
                            ' A blob that fails to decode records the row's reference in
                            ' BadEventsList and returns False; an exception instead clears evRet
                            ' and returns False without recording the reference.
                            If Not Scheduler.Global_Utils.DeSerializeObject(dbObject, evRet) Then
                                WriteMon("Warning", "Could not load event " & D1.Name & " due to an error.")
                                Try
                                    BadEventsList.Add(D1.evRef, D1.evRef)
                                Catch : End Try
                                Return False
                            End If
                            Exit For
                        Catch ex As Exception
                            fDEBUG_DATABASE("Exception deserializing Event from the database: " & ex.Message)
                            WriteMon("Error", "Exception deserializing Event from the database: " & ex.Message & "->" & ex.StackTrace)
                            evRet = Nothing
                            Return False
                        End Try
                End Select
            Next

            'plug-in triggers that hold "name:instance" in the plug-in name are split into their name and instance.
            Dim pTrigs As List(Of EvTrig_BASE) = Nothing
            Dim pTrig As EvTrig_PLUGIN = Nothing
            Dim bNeedsUpdate As Boolean = False
            If Not evRet Is Nothing Then
                bNeedsUpdate = False
                If Not evRet.Triggers Is Nothing Then
                    pTrigs = evRet.Triggers.GetAllOf(TRIGGER_TYPE.et_Plugin)
                    If Not pTrigs Is Nothing AndAlso pTrigs.Count > 0 Then
                        For Each ptb In pTrigs
                            If Not ptb Is Nothing Then
                                Try
                                    pTrig = DirectCast(ptb, EvTrig_PLUGIN)
                                Catch ex As Exception
                                    pTrig = Nothing
                                End Try
                                If Not pTrig Is Nothing Then
                                    ' Only names containing a colon are touched, and both parts
                                    ' are trimmed. bNeedsUpdate is set before the split, so even
                                    ' when the split throws and is ignored the event is still
                                    ' queued for resaving.
                                    If Not pTrig.mvarPlugName Is Nothing AndAlso pTrig.mvarPlugName.Contains(":") Then
                                        Try
                                            bNeedsUpdate = True
                                            pTrig.mvarPIName = MidString(pTrig.mvarPlugName, 1, ":").Trim
                                            pTrig.mvarPIInstance = MidString(pTrig.mvarPlugName, 2, ":").Trim
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
                If bNeedsUpdate Then
                    Try
                        If colEventReSave Is Nothing Then colEventReSave = New List(Of EventClass)
                        colEventReSave.Add(evRet)
                    Catch : End Try
                End If

            End If

            ' Version differences are queued independently of the plug-in rewrite above, comparing
            ' the stored version with the decoded event's own Version.
            If DBVer <> evRet.Version Then
                Try
                    If colEventReSave Is Nothing Then colEventReSave = New List(Of EventClass)
                    colEventReSave.Add(evRet)
                Catch : End Try
            End If
            Return True

        Catch ex As Exception
            fDEBUG_DATABASE("Exception in SQLReader for Event Record: " & ex.Message)
            evRet = Nothing
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads every Counters row into clsCOUNTER objects. A row is skipped when its version differs
    ''' from a freshly built counter's, when it has no name, when its blob is missing or empty, or
    ''' when the blob fails to decode; only counters with a non-empty CounterName are returned. An
    ''' empty table, a failed connection or an exception gives Nothing.
    ''' </summary>
    Private Function GetAllCounters() As clsCOUNTER()
        fDEBUG_DATABASE("GetAllCounters called.")
        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        DBG = GetConnectionADODB(DBOpenMode.Read)
        If DBG Is Nothing Then
            Return Nothing
        End If

        Dim cv As clsCOUNTER = Nothing
        Try
            ' Built only to learn the current counter version; its name is not used anywhere.
            Dim testobject As New clsCOUNTER("Unnamed DB Test")
            Dim Counters As New List(Of clsCOUNTER)
            Dim dbID As String
            Dim dbVer As Double
            Dim dbObject As Byte() = Nothing

            SQLC = DBG.CreateCommand
            SQLC.CommandText = "select * from Counters"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                While SQLreader.Read
                    dbID = ""
                    'check the version before reading the data object.
                    For i As Integer = 0 To SQLreader.FieldCount - 1
                        Select Case SQLreader.GetName(i).ToLower
                            Case "countername" : ReadDB(dbID, SQLreader, i)
                            Case "object_version"
                                ReadDB(dbVer, SQLreader, i)
                                ' The name is known here only if the countername column came
                                ' before object_version in the row; otherwise the message shows
                                ' "(Unknown)", and the row is skipped either way.
                                If dbVer <> testobject.Version Then
                                    If StringIsNullOrEmpty(dbID) Then dbID = "(Unknown)"
                                    fDEBUG_DATABASE("There is a counter with an unsupported version in the database - it will NOT be loaded! TimerName: " & dbID)
                                    WriteMon("Error", "There is a counter with an unsupported version in the database - it will NOT be loaded! TimerName: " & dbID, "#FF0000", 0, "GetCounterTriggers")
                                    Continue While
                                End If
                        End Select
                    Next

                    'if we were unable to read the name, then we can't do anything with this object.
                    If StringIsNullOrEmpty(dbID) Then
                        fDEBUG_DATABASE("A counter was read from the database that does not have a name - it cannot be used.")
                        WriteMon("Error", "A counter was read from the database that does not have a name - it cannot be used.", "#FF0000", 0, "GetCounterTriggers")
                        Continue While
                    End If
                    ' The counter is created with the trimmed row name and the blob is then
                    ' deserialized into it. An exception during deserialization is only logged;
                    ' the loop goes on and cv, as it then stands, is still added if it has a name.
                    cv = New clsCOUNTER(dbID.Trim)
                    For i As Integer = 0 To SQLreader.FieldCount - 1
                        Select Case SQLreader.GetName(i).ToLower
                            Case "object_data"
                                ReadDB(dbObject, SQLreader, i)
                                If dbObject Is Nothing OrElse dbObject.Length < 1 Then
                                    Continue While
                                End If
                                Try
                                    If Not Scheduler.Global_Utils.DeSerializeObject(dbObject, cv) Then
                                        WriteMon("Warning", "Unable to counter from event, name: " & dbID)
                                        cv = Nothing
                                        Continue While
                                    End If
                                Catch ex As Exception
                                    fDEBUG_DATABASE("Exception deserializing Counter from the database: " & ex.Message)
                                    WriteMon("Error", "Exception deserializing Counter from the database: " & ex.Message)
                                End Try

                        End Select
                    Next
                    If Not cv Is Nothing Then
                        If Not StringIsNullOrEmpty(cv.CounterName) Then
                            Counters.Add(cv)
                        End If
                    End If
                End While
                SQLreader.Close()
                Return Counters.ToArray
            Else
                SQLreader.Close()
                Return Nothing
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetAllCounters: " & ex.Message)
            Return Nothing
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Same procedure as GetAllCounters for the Timers table and clsTIMER: version and name are
    ''' checked first, each row's blob is deserialized into a timer named after the row, and only
    ''' timers with a non-empty TimerName are returned; an empty table or an error gives Nothing.
    ''' </summary>
    Private Function GetAllTimers() As clsTIMER()
        fDEBUG_DATABASE("GetAllTimers called.")
        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        DBG = GetConnectionADODB(DBOpenMode.Read)
        If DBG Is Nothing Then
            Return Nothing
        End If
        Dim tv As clsTIMER = Nothing
        Try
            ' Only the version of this object is used; the time in its name is not read.
            Dim testobject As New clsTIMER("Test at " & Now.ToString)
            Dim Timers As New List(Of clsTIMER)
            Dim dbID As String
            Dim dbVer As Double
            Dim dbObject As Byte() = Nothing

            SQLC = DBG.CreateCommand
            SQLC.CommandText = "select * from Timers"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                While SQLreader.Read
                    dbID = ""
                    'check the version before reading the data object.
                    For i As Integer = 0 To SQLreader.FieldCount - 1
                        Select Case SQLreader.GetName(i).ToLower
                            Case "timername" : ReadDB(dbID, SQLreader, i)
                            Case "object_version"
                                ReadDB(dbVer, SQLreader, i)
                                If dbVer <> testobject.Version Then
                                    If StringIsNullOrEmpty(dbID) Then dbID = "(Unknown)"
                                    fDEBUG_DATABASE("There is a timer with an unsupported version in the database - it will NOT be loaded! TimerName: " & dbID)
                                    WriteMon("Error", "There is a timer with an unsupported version in the database - it will NOT be loaded! TimerName: " & dbID, "#FF0000", 0, "GetTimerTriggers")
                                    Continue While
                                End If
                        End Select
                    Next

                    'if we were unable to read the name, then we can't do anything with this object.
                    If StringIsNullOrEmpty(dbID) Then
                        fDEBUG_DATABASE("A timer was read from the database that does not have a name - it cannot be used.")
                        WriteMon("Error", "A timer was read from the database that does not have a name - it cannot be used.", "#FF0000", 0, "GetCounterTriggers")
                        Continue While
                    End If
                    tv = New clsTIMER(dbID.Trim)
                    For i As Integer = 0 To SQLreader.FieldCount - 1
                        Select Case SQLreader.GetName(i).ToLower
                            Case "object_data"
                                ReadDB(dbObject, SQLreader, i)
                                If dbObject Is Nothing OrElse dbObject.Length < 1 Then
                                    Continue While
                                End If
                                Try
                                    If Not Scheduler.Global_Utils.DeSerializeObject(dbObject, tv) Then
                                        WriteMon("Warning", "Unable to load timer, name: " & dbID)
                                        tv = Nothing
                                        Continue While
                                    End If
                                Catch ex As Exception
                                    fDEBUG_DATABASE("Exception deserializing Timer from the database: " & ex.Message)
                                    WriteMon("Error", "Exception deserializing Timer from the database: " & ex.Message)
                                End Try

                        End Select
                    Next
                    If Not tv Is Nothing Then
                        If Not StringIsNullOrEmpty(tv.TimerName) Then
                            Timers.Add(tv)
                        End If
                    End If
                End While
                SQLreader.Close()
                Return Timers.ToArray
            Else
                SQLreader.Close()
                Return Nothing
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetAllTimers: " & ex.Message)
            Return Nothing
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Three results so callers can tell a missing row from a failed lookup; EventAddUpdate inserts
    ''' on No, updates on Yes and writes nothing on Error_Occurred.
    ''' </summary>
    Public Enum enumExistsDB
        Yes
        No
        Error_Occurred
    End Enum

    ''' <summary>
    ''' Looks the name up in the upper-case column after trimming and upper-casing it, so " Lights "
    ''' is searched as "LIGHTS"; an empty name or any database failure gives Error_Occurred.
    ''' </summary>
    Private Function CategoryExistsInDB(ByVal CategoryName As String) As enumExistsDB
        If StringIsNullOrEmpty(CategoryName) Then
            Return enumExistsDB.Error_Occurred
        End If

        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        DBG = GetConnectionADODB(DBOpenMode.Read)
        If DBG Is Nothing Then
            Return enumExistsDB.Error_Occurred
        End If

        Try
            SQLC = DBG.CreateCommand
            SQLC.CommandText = "SELECT * from Categories WHERE NameUCASE = @name LIMIT 1"
            SQLC.Parameters.AddWithValue("@name", CategoryName.Trim.ToUpper)
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                SQLreader.Close()
                Return enumExistsDB.Yes
            Else
                SQLreader.Close()
                Return enumExistsDB.No
            End If
        Catch ex As Exception
            Return enumExistsDB.Error_Occurred
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Checks for any row with this reference through a read-only connection; No means only that
    ''' the query ran and found nothing.
    ''' </summary>
    Private Function EventExistsInDB(ByVal EvRef As Integer) As enumExistsDB
        fDEBUG_DATABASE("EventExistsInDB(EvRef=" & EvRef.ToString & ")")

        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        DBG = GetConnectionADODB(DBOpenMode.Read)
        If DBG Is Nothing Then
            Return enumExistsDB.Error_Occurred
        End If

        Try
            SQLC = DBG.CreateCommand
            SQLC.CommandText = "SELECT * from Events WHERE evref = " & EvRef.ToString(P) & " LIMIT 1"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                SQLreader.Close()
                Return enumExistsDB.Yes
            Else
                SQLreader.Close()
                Return enumExistsDB.No
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in EventExistsInDB (EvRef=" & EvRef.ToString & "): " & ex.Message)
            Return enumExistsDB.Error_Occurred
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads every EventGroups row in a single column scan, so the group name and object_version
    ''' must come before object_data in the row for the version flag and messages to apply. A
    ''' version mismatch changes nothing unless reading the blob throws, in which case the row is
    ''' skipped; a blob that throws while deserializing gets its group deleted from the database.
    ''' Only groups with a non-empty Group name are returned; an empty table or an error gives
    ''' Nothing.
    ''' </summary>
    Private Function GetEventGroups() As EventGroup()
        fDEBUG_DATABASE("GetEventGroups called.")
        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing
        Dim SQLreader As SQLiteDataReader = Nothing

        DBG = GetConnectionADODB(DBOpenMode.Read)
        If DBG Is Nothing Then
            Return Nothing
        End If

        Dim EGX As EventGroup = Nothing
        Try
            Dim testobject As New EventGroup
            Dim EventGroups As New List(Of EventGroup)
            Dim dbID As String
            Dim dbVer As Double
            Dim dbObject As Byte() = Nothing
            Dim bWrongVersion As Boolean = False

            SQLC = DBG.CreateCommand
            SQLC.CommandText = "select * from EventGroups"
            SQLreader = SQLC.ExecuteReader
            If SQLreader.HasRows Then
                While SQLreader.Read
                    dbID = ""
                    ' EGX and the version flag are reset for each row; dbObject is not, but it is
                    ' overwritten whenever object_data is read.
                    EGX = New EventGroup
                    bWrongVersion = False


                    For i As Integer = 0 To SQLreader.FieldCount - 1
                        Select Case SQLreader.GetName(i).ToLower
                            Case "group" : ReadDB(dbID, SQLreader, i)
                            Case "object_version"
                                ReadDB(dbVer, SQLreader, i)
                                If dbVer <> testobject.Version Then
                                    bWrongVersion = True
                                End If
                            Case "object_data"
                                If bWrongVersion Then
                                    Try
                                        ReadDB(dbObject, SQLreader, i)
                                    Catch ex As Exception
                                        If StringIsNullOrEmpty(dbID) Then dbID = "(Unknown)"
                                        fDEBUG_DATABASE("There is an event group with an unsupported version in the database - it will NOT be loaded! Group: " & dbID)
                                        WriteMon("Error", "There is an event group with an unsupported version in the database - it will NOT be loaded! Group: " & dbID, "#FF0000", 0, "GetEventGroups")
                                        Continue While
                                    End Try
                                Else
                                    ReadDB(dbObject, SQLreader, i)
                                End If
                                If dbObject Is Nothing OrElse dbObject.Length < 1 Then
                                    Continue While
                                End If
                                Try
                                    If Not Scheduler.Global_Utils.DeSerializeObject(dbObject, EGX) Then
                                        WriteMon("Warning", "Unable to load event group, name: " & dbID)
                                        EGX = Nothing
                                        Continue While
                                    End If
                                Catch ex As Exception
                                    fDEBUG_DATABASE("Exception deserializing EventGroup from the database: " & ex.Message)
                                    WriteMon("Error", "Exception deserializing EventGroup from the database: " & ex.Message)
                                    EGX = Nothing
                                    ' The delete runs while this reader's connection is still
                                    ' open, through a separate read/write connection; its result
                                    ' and any error are ignored, and Exit For leaves EGX Nothing
                                    ' so the group is not returned.
                                    If Not dbID Is Nothing AndAlso Not String.IsNullOrEmpty(dbID.Trim) Then
                                        Try
                                            DeleteEventGroup(dbID)
                                        Catch : End Try
                                    End If
                                    Exit For
                                End Try
                        End Select
                    Next
                    If Not EGX Is Nothing Then
                        If Not StringIsNullOrEmpty(EGX.Group) Then
                            EventGroups.Add(EGX)
                        End If
                    End If
                End While
                SQLreader.Close()
                Return EventGroups.ToArray
            Else
                SQLreader.Close()
                Return Nothing
            End If
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in GetEventGroups: " & ex.Message)
            Return Nothing
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Tries an exact match on Group first and, only if that deletes nothing, a match of the
    ''' upper-cased name against GroupUCASE; for "Lighting " the first try uses 'Lighting' and the
    ''' second 'LIGHTING'. True means at least one row was deleted.
    ''' </summary>
    Private Function DeleteEventGroup(ByVal GroupName As String) As Boolean
        'this deletes a category - no dependency checks completed here to see if events are using it.
        'if required, they should be done in the layer above this.
        If StringIsNullOrEmpty(GroupName) Then
            Return False
        End If
        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("DeleteEventGroup(Group=" & GroupName & ")", DEBUG_DATABASE)

        Dim DBG As SQLiteConnection = Nothing
        Dim SQLC As SQLiteCommand = Nothing

        DBG = GetConnectionADODB(DBOpenMode.ReadWrite)
        If DBG Is Nothing Then
            Return False
        End If

        Try
            SQLC = DBG.CreateCommand
            SQLC.CommandText = "DELETE from EventGroups where [Group] = @group"
            SQLC.Parameters.AddWithValue("@group", GroupName.Trim)
            If SQLC.ExecuteNonQuery() < 1 Then
                SQLC.Parameters.Clear()
                SQLC.CommandText = "DELETE from EventGroups where [GroupUCASE] = @group"
                SQLC.Parameters.AddWithValue("@group", GroupName.Trim.ToUpper)
                If SQLC.ExecuteNonQuery() < 1 Then Return False
            End If
            Return True
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in DeleteEventGroup (Group=" & GroupName & "): " & ex.Message)
            Return False
        Finally
            SQLC.Dispose()
            DBG.Close()
            DBG.Dispose()
        End Try
    End Function

End Class
End Namespace
