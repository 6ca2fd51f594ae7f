Imports System.Data.SQLite
Imports System.Linq
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia.AlvoTra
Partial Friend Class EnergyDatabase

    ''' <summary>
    ''' Get the ADO Connection for the database
    ''' </summary>
    ''' <returns>ADO connection</returns>
    ''' <remarks></remarks>
    Private Function GetConnectionADODB(ByVal Mode As DBOpenMode) As SQLiteConnection

        Dim fName As String = ""
        Dim bReadOnly As Boolean
        Dim TryCount As Integer
        Dim DeleteTried As Boolean

        If Mode = DBOpenMode.Read Then
            'Open ReadOnly
            bReadOnly = True
        Else
            'Open readwrite
            bReadOnly = False
        End If

        fName = FixPath(mDBFileName)

        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then
            WriteDebugLog("GetADOConnection: " & fName, DEBUG_DATABASE, False, False, False, False, False)
        End If

        ' Open sequence: a first failure waits 5 s and retries. A second failure waits once more
        ' and retries. A third failure renames the file to -bad.hsd and returns Nothing.
        Do
            Try
                GetConnectionADODB = Nothing

                GetConnectionADODB = New SQLiteConnection

                If FileExists(fName) = True Then
                    'Open the Energy database
                    If bWroteDBName = False Or (gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "") Then ' sometimes opening sqlite db appears to lock the database on a network share
                        WriteMon("Database", "Opening (Mode=" & IIf(bReadOnly, "Read Only", "Read/Write") & ") up HomeSeer Energy database " & fName, "", 0, "HomeSeer", 0, True, 0, 0)
                        bWroteDBName = True
                    End If

                    Try
                        GetConnectionADODB.ConnectionString = GetConnectString(fName, bReadOnly)
                        GetConnectionADODB.Open()
                    Catch ex As Exception
                        If TryCount < 1 Then
                            'sometimes it fails the first time after reboot due to issues with releasing DBs from HSCF
                            WriteMon("Warning", "Energy Database failed to open, waiting then retrying..." & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            System.Threading.Thread.Sleep(5000)
                            TryCount += 1
                            Continue Do
                        Else
                            If DeleteTried = False Then
                                ' The journal is kept so SQLite can replay its rollback data on
                                ' open; wait once more.
                                System.Threading.Thread.Sleep(5000)
                                DeleteTried = True
                                Continue Do
                            End If
                            WriteMon("Error", "Energy Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            WriteMon("Error", "Saving malformed Energy Database.  File: " & mDBFileName.Replace(".hsd", "-bad.hsd") & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                            ' After the rename, the next call finds no file and creates an empty
                            ' database under the original name. If a -bad.hsd file already exists,
                            ' File.Move throws and the outer handler returns Nothing.
                            System.IO.File.Move(fName, fName.Replace(".hsd", "-bad.hsd"))
                            GetConnectionADODB = Nothing
                        End If
                    End Try
                    Exit Do
                Else
                    Try
                        'create the energy database.  There is no data defaults needed yet for this one at present
                        GetConnectionADODB.ConnectionString = GetConnectString(fName, False) 'must open with write access or HomeSeer cannot start due to a locked database.

                        'check path exists
                        Dim strDirectory As String = System.IO.Path.GetDirectoryName(fName)
                        If Not System.IO.Directory.Exists(strDirectory) Then
                            System.IO.Directory.CreateDirectory(strDirectory)
                        End If

                        ' CreateFile makes an empty file with no tables.
                        SQLiteConnection.CreateFile(fName)
                        GetConnectionADODB.Open()

                        Exit Do

                    Catch ex As Exception
                        WriteMon("Error", "Energy failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        GetConnectionADODB = Nothing
                        Exit Do

                    End Try
                End If
            Catch ex As Exception
                WriteMon("Error", "GetConnection error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                GetConnectionADODB = Nothing
                Exit Do
            End Try
        Loop
    End Function

    Private Function GetConnectString(DBFile As String, bReadOnly As Boolean) As String
        ' An empty name yields an empty connection string. Open then fails and goes through the
        ' retry sequence in GetConnectionADODB.
        If String.IsNullOrEmpty(DBFile) Then
            WriteMon("Error", "DB Connection string for Energy database cannot be generated with a null file name.", "", 0, "HomeSeer", 0, True, 0, 0)
            fDEBUG_DATABASE("DB Connection string for Energy database was called with a null database file name.")
            Return ""
        End If
        If bReadOnly Then
            Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=True"
        Else
            Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=False"
        End If
    End Function


    ''' <summary>
    ''' Get the name of the database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDB() As String
        Return mDBFileName
    End Function

    ''' <summary>
    ''' Set the name of the database
    ''' </summary>
    ''' <param name="sDatapath"></param>
    ''' <remarks></remarks>
    Public Sub SetDB(ByVal sDatapath As String)

        fDEBUG_DATABASE("SetDB Energy (" & sDatapath & ")")
        mDBFileName = sDatapath
        NameSet = True
    End Sub

    Public Function CountEnergyDetail() As Integer

        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then
            WriteDebugLog("CountEnergyDetail", DEBUG_DATABASE, False, False, False, False, False)
        End If

        Dim cmd As SQLiteCommand = Nothing
        Dim rs As SQLiteDataReader = Nothing
        Dim thisCount As Integer = 0
        Dim db As SQLiteConnection = Nothing
        SyncLock (DBLock)
            ' The connection is opened inside the lock, so a create or rename happens under DBLock
            ' too.
            db = GetConnectionADODB(DBOpenMode.ReadWrite)

            ' -1 means no connection, while 0 means an empty table.
            If db Is Nothing Then Return -1

            Try
                cmd = db.CreateCommand()
                cmd.CommandText = "SELECT Count(*) from [EnergyData]"
                rs = cmd.ExecuteReader
                If rs.HasRows Then
                    While rs.Read
                        For i = 0 To rs.FieldCount - 1
                            ' The count column is found by name, ignoring case and surrounding
                            ' spaces.
                            If rs.GetName(i).ToString.Trim.ToLower = "count(*)" Then
                                ReadDB(thisCount, rs, i)
                                Exit For
                            End If
                        Next
                    End While
                    rs.Close()
                Else
                    rs.Close()
                End If

                Return thisCount

            Catch ex As Exception
                WriteMon("Error", "CountEnergyDetail Error: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return -1
            Finally
                cmd.Dispose()
                db.Close() : db.Dispose()
            End Try
        End SyncLock
    End Function

    Friend Function Compact_Energy_Data() As Integer

        ' The flag is set for the whole run, and a second call returns -1 while it is set.
        If In_Compact Then Return -1

        In_Compact = True

        WriteMon("Energy DB Info", "Energy database compaction initiated.", "", 0, "HomeSeer", 0, True, 0, 0)

        Dim elist_count As Integer
        Dim ElData_list As List(Of EnergyData) = Nothing

        Dim CD1 As DateTime
        Dim CD2 As DateTime
        Dim CD3 As DateTime

        Dim data_start As Integer = 0
        Dim data_end As Integer = 0

        Try

            data_start = CountEnergyDetail()

            ' -1 from a failed open also lands here, so a database that cannot be counted is
            ' vacuumed and treated as empty.
            If data_start < 1 Then
                WriteMon("Energy DB Info", "No Records. Vacuuming database to condense.", "", 0, "HomeSeer", 0, True, 0, 0)
                VacuumEnergyDB()
                GoTo cedata_done
            End If

            WriteMon("Energy DB Info", "Compacting data older than 10 years...", "", 0, "HomeSeer", 0, True, 0, 0)
            CD3 = Now.AddYears(-10)
            CD2 = New DateTime(CD3.Year, CD3.Month, 1)
            CD1 = Now.AddYears(-50)

            ElData_list = GetEnergyDataMatch_byDevice_Date("-1", CD1, CD2)

            If ElData_list IsNot Nothing Then
                If ElData_list.Count >= 1 Then
                    elist_count = GetEnergyRefs(CD1, CD2)
                    ' The threshold 480 is 40 years × 12 monthly blocks per device for the window
                    ' from 50 to 10 years ago. The stage runs only when there are more readings
                    ' than that.
                    elist_count = elist_count * 480
                    If ElData_list.Count > elist_count Then
                        If Not Compact_Energy_Data_Util(ElData_list, New TimeSpan(30, 0, 0, 0)) Then
                            ' A failed stage skips all younger stages and the size-based pass, but
                            ' still reaches the completion log and resets In_Compact.
                            GoTo cedata_done
                        End If
                    End If
                End If
            End If

            WriteMon("Energy DB Info", "Compacting data older than 5 years...", "", 0, "HomeSeer", 0, True, 0, 0)
            CD3 = Now.AddYears(-5)
            CD2 = New DateTime(CD3.Year, CD3.Month, 1)
            ' This moves the boundary to the Sunday nearest the 1st. Monday to Wednesday go back 1
            ' to 3 days, and Thursday to Saturday go forward 3 to 1 days. Example: a 1st falling
            ' on Thursday becomes Sunday the 4th.
            Select Case CD2.DayOfWeek
                Case DayOfWeek.Monday
                    CD2 = CD2.AddDays(-1.0)
                Case DayOfWeek.Tuesday
                    CD2 = CD2.AddDays(-2.0)
                Case DayOfWeek.Wednesday
                    CD2 = CD2.AddDays(-3.0)
                Case DayOfWeek.Thursday
                    CD2 = CD2.AddDays(3.0)
                Case DayOfWeek.Friday
                    CD2 = CD2.AddDays(2.0)
                Case DayOfWeek.Saturday
                    CD2 = CD2.AddDays(1.0)
                Case DayOfWeek.Sunday

            End Select


            CD3 = Now.AddYears(-10)
            CD1 = New DateTime(CD3.Year, CD3.Month, 1)

            ElData_list = GetEnergyDataMatch_byDevice_Date("-1", CD1, CD2)

            If ElData_list IsNot Nothing Then
                If ElData_list.Count >= 1 Then
                    elist_count = GetEnergyRefs(CD1, CD2)
                    ' 260 is 5 years × 52 weekly blocks per device.
                    elist_count = elist_count * 260
                    If ElData_list.Count > elist_count Then
                        If Not Compact_Energy_Data_Util(ElData_list, New TimeSpan(7, 0, 0, 0)) Then
                            GoTo cedata_done
                        End If
                    End If
                End If
            End If


            WriteMon("Energy DB Info", "Compacting data older than 3 years...", "", 0, "HomeSeer", 0, True, 0, 0)
            CD3 = Now.AddYears(-3)
            CD2 = New DateTime(CD3.Year, CD3.Month, 1)
            CD3 = Now.AddYears(-5)
            CD1 = New DateTime(CD3.Year, CD3.Month, 1)

            ElData_list = GetEnergyDataMatch_byDevice_Date("-1", CD1, CD2)

            If ElData_list IsNot Nothing Then
                If ElData_list.Count >= 1 Then
                    elist_count = GetEnergyRefs(CD1, CD2)
                    ' 731 is 2 years of daily blocks, with one leap day.
                    elist_count = elist_count * 731
                    If ElData_list.Count > elist_count Then
                        If Not Compact_Energy_Data_Util(ElData_list, New TimeSpan(1, 0, 0, 0)) Then
                            GoTo cedata_done
                        End If
                    End If
                End If
            End If

            CD3 = Now.AddYears(-2)
            CD2 = New DateTime(CD3.Year, CD3.Month, 1)
            CD3 = Now.AddYears(-3)
            CD1 = New DateTime(CD3.Year, CD3.Month, 1)

            ElData_list = GetEnergyDataMatch_byDevice_Date("-1", CD1, CD2)

            If ElData_list IsNot Nothing Then
                If ElData_list.Count >= 1 Then
                    elist_count = GetEnergyRefs(CD1, CD2)
                    ' 2196 is 366 days × 6 four-hour blocks.
                    elist_count = elist_count * 2196
                    If ElData_list.Count > elist_count Then
                        If Not Compact_Energy_Data_Util(ElData_list, New TimeSpan(4, 0, 0)) Then
                            GoTo cedata_done
                        End If
                    End If
                End If
            End If

            WriteMon("Energy DB Info", "Compacting data older than 1 year...", "", 0, "HomeSeer", 0, True, 0, 0)
            CD3 = Now.AddYears(-1)
            CD2 = New DateTime(CD3.Year, CD3.Month, 1)
            CD3 = Now.AddYears(-2)
            CD1 = New DateTime(CD3.Year, CD3.Month, 1)

            ElData_list = GetEnergyDataMatch_byDevice_Date("-1", CD1, CD2)

            If ElData_list IsNot Nothing Then
                If ElData_list.Count >= 1 Then
                    elist_count = GetEnergyRefs(CD1, CD2)
                    ' 8784 is 366 days × 24 hourly blocks.
                    elist_count = elist_count * 8784
                    If ElData_list.Count > elist_count Then
                        If Not Compact_Energy_Data_Util(ElData_list, New TimeSpan(1, 0, 0)) Then
                            GoTo cedata_done
                        End If
                    End If
                End If
            End If

            WriteMon("Energy DB Info", "Compacting data older than 4 months...", "", 0, "HomeSeer", 0, True, 0, 0)
            CD2 = Now.AddMonths(-4)
            CD3 = Now.AddYears(-1)
            CD1 = New DateTime(CD3.Year, CD3.Month, 1)

            ElData_list = GetEnergyDataMatch_byDevice_Date("-1", CD1, CD2)

            If ElData_list IsNot Nothing Then
                If ElData_list.Count >= 1 Then
                    elist_count = GetEnergyRefs(CD1, CD2)
                    ' 26352 is 366 days × 72 twenty-minute blocks.
                    elist_count = elist_count * 26352
                    If ElData_list.Count > elist_count Then
                        If Not Compact_Energy_Data_Util(ElData_list, New TimeSpan(0, 20, 0)) Then
                            GoTo cedata_done
                        End If
                    End If
                End If
            End If

            WriteMon("Energy DB Info", "Compacting remaining data...", "", 0, "HomeSeer", 0, True, 0, 0)
            CEDU()

cedata_done:
            WriteMon("Energy DB Info", "All energy database compacting routines completed.", "", 0, "HomeSeer", 0, True, 0, 0)
            In_Compact = False

            ' 0 or -1 is returned without Analyze. Otherwise the result is the number of readings
            ' removed.
            If data_start < 1 Then Return data_start

            data_end = CountEnergyDetail()
            If data_end < 1 Then Return data_end

            WriteMon("Energy DB Info", "Running Analyse operation.", "", 0, "HomeSeer", 0, True, 0, 0)
            RunAnalyze(Nothing)

            Return data_start - data_end

        Catch ex As Exception
            In_Compact = False

            ExceptCount += 1

            ' The first nine exceptions in a row go only to the debug log. The tenth is logged as
            ' an error and the count restarts.
            If ExceptCount < 10 Then
                fDEBUG_DATABASE("Exception in Compact_Energy_Data: " & ex.Message)
                'most likely a concurrent access error in the database process management and will recover. if it is not recovered, we will get a notice with the error count below
            Else
                ExceptCount = 0 'log the issue for awhile, then start trying again.
                WriteMon("Error", "Exception compacting the energy database data: " & ex.Message, "", 0, "Database_Energy/Compact_Energy_Data", Err.Number, True, 0, 0)
            End If

            Return -1
        End Try

    End Function

    Private Function CEDU() As Boolean
        'checks the database and compacts the database if it is beyond the gEnergySizeMB value
        'this interative function will
        'Compacts the energy database as much as possible to the gEnergySizeMB value

        Dim energy_data As EnergyData


        Dim CurrentDate As Date
        Dim RecordDate As Date
        Dim sShortDatePattern As String
        Dim sLongTimePattern As String
        Dim cDateSeparator As String
        Dim sParse As String


        Dim TimeBlock As Integer                      'how long in units per record to start compacting
        Dim sSql As String
        Dim ImportDate As Date

        Dim TotalDuration As Single = 0                      'amount of duration to capture as one record
        Dim TotalAmount As Single = 0                        'amount of amount in KwH to capture as one record
        Dim TotalDurationFinal As Single = 0                 'The adjusted end of durations
        Dim AmountFinal As Single                            'total of one record
        Dim TotalRate As Single = 0                          'total rate in KwH as we capture
        Dim Intervals As Integer 'records captured within one compacted record

        Dim dt As DataTable 'which contains the two-column table. 
        Dim ED_Data_List As List(Of EnergyData)

        Dim RefLists As List(Of Integer) 'list of Event Logs Refs
        Dim ref As Integer

        Dim mySql As StringBuilder

        Dim LastRecord As Integer = 0
        Dim RecordCounted As Integer = 0

        Dim db As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing

        Dim SingleSize As Single

        Dim SqlCreated As Boolean = False
        Dim appendstring As String = ""
        Dim CountBefore As Integer

        ' This runs once, before the first pass, not on each loop.
        ReProcessEnergyDates()

' Each pass vacuums, measures and merges the last four months again. The loop ends when the
' file is within gEnergySizeMB, when a pass removes no records, or when an error exits the function.
pass66:

        VacuumEnergyDB()

        ' This converts bytes to MB. Example: 157286400 bytes / 1048576 = 150.
        SingleSize = GetFileSize(HSDBEnergy.GetDB) / (1024 * 1024)

        If SingleSize <= gEnergySizeMB Then
            WriteMon("Energy DB", "Database is " & SingleSize & " MB in size. No further compaction needed.", "", 0, "HomeSeer", 0, True, 0, 0)
            TimeBlock = False
            SqlCreated = False
            Return False
        Else
            WriteMon("Energy DB", "Database is " & SingleSize - gEnergySizeMB & " MB larger than required and will have the data compacted.", "", 0, "HomeSeer", 0, True, 0, 0)
            CountBefore = CountEnergyDetail()
        End If

        'Get the current date format of the server
        Dim CultureToUse As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
        sShortDatePattern = CultureToUse.DateTimeFormat.ShortDatePattern
        sLongTimePattern = CultureToUse.DateTimeFormat.LongTimePattern
        cDateSeparator = CultureToUse.DateTimeFormat.DateSeparator

        'trim the year
        sParse = sShortDatePattern
        sParse = sParse.Replace("y", "")
        sParse = sParse.Replace("Y", "")

        'Is the date separator at the beginning or end of the sub-string
        If sParse.Substring(0, 1) = cDateSeparator Then
            sParse = sParse.Substring(1, sParse.Length - 1)
        ElseIf sParse.Substring(sParse.Length - 1, 1) = cDateSeparator Then
            sParse = sParse.Substring(0, sParse.Length - 1)
        ElseIf sParse.Contains(cDateSeparator & cDateSeparator) Then
            sParse.Replace(cDateSeparator & cDateSeparator, cDateSeparator)
        End If

        'sShortDatePattern = <the date format of the server like mmddyyyy, ddmmyyyy...
        'cDateSeparator = <the short date separator used by the server
        'sLongTimeFormat = <time format used by the server>
        'sParse = the short date format pattern without year


        WriteMon("Energy DB", "Calculating compact ratio.", "", 0, "HomeSeer", 0, True, 0, 0)
        ' This covers only the last four months. Older data is handled by the age stages in
        ' Compact_Energy_Data.
        CurrentDate = DateAdd(DateInterval.Month, -4, Now)

        sSql = "SELECT COUNT(ID) as Total, SUM(Duration) as TimeTotal FROM [EnergyData] WHERE [Amount_Start] >= '" & CurrentDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

        dt = ProcessSQL(sSql)

        If dt.Rows.Count > 0 AndAlso (IsDBNull(dt.Rows(0)("TimeTotal")) OrElse CLng(dt.Rows(0)("Total")) = 0) Then
            WriteMon("Energy DB", "No readings in the last four months to compact.", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        ElseIf dt.Rows.Count > 0 Then
            ' Block length is twice the mean record duration over the last four months, rounded up
            ' to whole minutes and held in seconds. Example: 36000 s over 1200 rows gives a 30 s
            ' mean, ×2 = 60, so the blocks are 60 s. Each pass rereads the table, so once rows are
            ' merged the next pass picks a longer block.
            TimeBlock = CInt(Math.Ceiling(CSng(dt.Rows(0)("TimeTotal") / dt.Rows(0)("Total")) * 2 / 60) * 60) 'the max is 60, so this distills this down to a ratio of 2 per set and the next highest minute to reduce 
        Else
            WriteMon("Error", "Exception in the ENERGY database retrieving data from the EnergyData table", "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Function
        End If

        WriteMon("Energy DB", "Records will be compacted to " & CStr(TimeBlock / 60) & " minute blocks of data.", "", 0, "HomeSeer", 0, True, 0, 0)

        CurrentDate = DateAdd(DateInterval.Month, -4, Now)

        RefLists = GetEnergy_Refs(CurrentDate.ToString, "")


        WriteMon("Energy Database", "Generating compaction records.", "", 0, "HomeSeer", 0, True, 0, 0)
        Try
            For Each ref In RefLists 'Cycle through all of the references that have older data.
                TotalAmount = 0
                TotalDuration = 0
                TotalRate = 0
                Intervals = 0
                LastRecord = 0
                RecordCounted = 0

                'Get all of the energy data for this ref at that time and find if any are over the TimeBlock value
                sSql = "SELECT * FROM [EnergyData] WHERE dvRef =" & ref & " AND [Amount_Start] >= '" & CurrentDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND [Direction] = 1 AND [Duration] < " & TimeBlock & " AND [Duration] >= 0"

                ED_Data_List = GetEnergyDataUtil(sSql)
                If ED_Data_List.Count > 0 Then

                    LastRecord = 0
                    mySql = New StringBuilder()
                    mySql.Append("BEGIN TRANSACTION;")
                    SqlCreated = True
                    ImportDate = Nothing
                    appendstring = ""

                    ' The DELETE and every INSERT share one BEGIN/END TRANSACTION, so the removed
                    ' rows and the blocks replacing them commit together.
                    mySql.Append("DELETE FROM [EnergyData] WHERE [dvRef] = " & ref & " AND [Amount_Start] >= '" & CurrentDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND [Direction] = 1 AND [Duration] < " & TimeBlock & ";")

                    For Each energy_data In ED_Data_List
                        ' The value is round-tripped through the current culture's short-date and
                        ' long-time patterns, keeping only the fields those patterns print.
                        RecordDate = CDate(energy_data.Amount_Start.ToString(sShortDatePattern & " " & sLongTimePattern)) 'take out the seconds, we don't want the duration of the time difference
                        ' ImportDate starts as Nothing, which has year 1. That marks the first
                        ' reading of a run, and the block start is set from it.
                        If ImportDate.Date.Year = 1 Then ImportDate = RecordDate
                        TotalAmount += energy_data.Amount 'the amount of watts it just set 
                        TotalDuration += energy_data.Duration 'the duration of what we processed, in case the duration is different than our value, we will want to record the amount of time we actually processed.
                        TotalRate += energy_data.Rate
                        Intervals += 1

                        ' A block is written once it holds TimeBlock seconds of duration, or once
                        ' a reading starts past the block end.
                        If TotalDuration >= TimeBlock Or RecordDate > DateAdd(DateInterval.Second, TimeBlock, ImportDate) Then 'are we over the timeblock limit?

                            'we passed the value and have a good enough record to import.
                            TotalDurationFinal = TotalDuration - TimeBlock 'we now need to adjust the end date and amount for how far we exceed the end date and amount
                            ' Rate is a plain mean over the readings in the block, not weighted by
                            ' duration, and the carried part contributes no rate.
                            TotalRate = TotalRate / Intervals

                            If TotalDurationFinal > 0 Then
                                'adjust the final amount for the discrepancy from when the date is over the final records end date
                                AmountFinal = energy_data.Amount * (TotalDurationFinal / energy_data.Duration)
                            Else
                                ' A flush caused by a time gap rather than by filled duration has
                                ' a negative excess, so nothing carries and the row keeps its
                                ' shorter duration.
                                TotalDurationFinal = 0
                                AmountFinal = 0
                            End If

                            TotalAmount = TotalAmount - AmountFinal 'take off the value from the next series of records that is not needed yet.
                            TotalDuration = TotalDuration - TotalDurationFinal

                            'Import the record for that period
                            If (RecordCounted Mod 100) = 0 Or RecordCounted = 0 Then
                                mySql.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")
                            End If
                            mySql.Append("(" & ref & ",1," & TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & ImportDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateAdd(DateInterval.Second, TimeBlock, ImportDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & TotalDuration.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & TotalRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0)")
                            RecordCounted += 1

                            ' The statement is closed with ";" after every 100th row. It is also
                            ' closed when every reading produced a row. Otherwise the row ends in
                            ' "," and the statement is left open for the next row.
                            If (RecordCounted Mod 100) = 0 Or RecordCounted = ED_Data_List.Count Then
                                appendstring = ";"
                            Else
                                appendstring = ","
                            End If

                            mySql.Append(appendstring)

                            ' The next block starts where the carried part began: the excess
                            ' seconds before this reading's time.
                            ImportDate = DateAdd(DateInterval.Second, -TotalDurationFinal, RecordDate) 'and set for the beginning of the next "new" date
                            TotalAmount = AmountFinal 'resetting the new amount
                            TotalDuration = TotalDurationFinal
                            TotalRate = 0
                            Intervals = 0
                        End If
                    Next

                    'None of the last records went past the end, we need to add what is left

                    If TotalDuration > 0 Then
                        ' A "," separator means an INSERT is still open and the leftover row is
                        ' appended to it. Otherwise a new INSERT header is needed.
                        If appendstring <> "," Then
                            mySql.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")
                        End If
                        mySql.Append("(" & ref & ",1," & TotalAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",'" & ImportDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','" & DateAdd(DateInterval.Second, TimeBlock, ImportDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," & TotalDuration.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & TotalRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0);")
                    Else
                        ' With no leftover row, a trailing comma would leave an unfinished
                        ' statement, so it is replaced by ";".
                        If appendstring = "," Then
                            mySql.Remove(mySql.Length - 1, 1)
                            mySql.Append(";")
                        End If
                    End If

                    'now we have a link list of commands to submit
                    mySql.Append("END TRANSACTION;")

                    If SqlCreated Then
                        WriteMon("Energy DB", "SQL statments completed. Modifying database for Ref " & ref & ".", "", 0, "HomeSeer", 0, True, 0, 0)

                        ' Each device gets its own connection and transaction. A failed statement
                        ' is logged and the loop moves on to the next device.
                        db = GetConnectionADODB(DBOpenMode.ReadWrite)

                        If db IsNot Nothing Then
                            SyncLock (DBLock)
                                Try
                                    cmd = db.CreateCommand()
                                    cmd.CommandText = mySql.ToString
                                    cmd.ExecuteNonQuery()
                                Catch ex As Exception
                                    WriteMon("Error", "Exception adding record(s) to the ENERGY database(" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                Finally
                                    cmd.Dispose()
                                    db.Close() : db.Dispose()
                                End Try
                            End SyncLock
                        Else
                            WriteMon("Error", "Exception opening connection to the ENERGY database for consolidation.", "", 0, "HomeSeer", 0, True, 0, 0)
                            ' A failed open ends the function without rechecking the size.
                            Exit Function
                        End If
                        SqlCreated = False
                    End If

                End If
            Next
        Catch Ex As Exception
            ' Any exception ends the pass without rechecking the size.
            WriteMon("Energy DB", "Compaction had an issue: " & Ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Function
        End Try

        WriteMon("Energy DB", "Compaction of remaining data completed, rechecking database size...", "", 0, "HomeSeer", 0, True, 0, 0)

        If CountEnergyDetail() >= CountBefore Then
            WriteMon("Energy DB", "No further records could be compacted.", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End If

        GoTo pass66

    End Function

End Class
End Namespace
