' Keeps a SQLite energy database: it builds the schema, upgrades older layouts in place, looks up
' the per-kWh rate for a moment in time, and runs maintenance (VACUUM, ANALYZE, query-plan
' logging, reading the stored version). Every method except CreateEnergyDB and the Create*Table
' helpers takes SyncLock on DBLock, so database work is serialized across threads. Each of those
' methods gets its own connection from GetConnectionADODB and closes it before releasing the lock.
' CreateEnergyDB writes version 102 with the Control, Energy and EnergyData tables. AlterEnergyDB
' then adds columns and the Rates, Graphs, LinkedGraphs and GraphData tables, and stamps version
' 103, which GetDBVersion reads back.
Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports System.Text
Imports Scheduler

Imports System.IO
Imports System.Math
Imports Hspi
Namespace SyvoNia.AlvoTra
Partial Friend Class EnergyDatabase

    Private bWroteDBName As Boolean = False
    Private gDBFileNamePrev As String = ""
    ' This variable caches the filename of the current database. 
    Private mDBFileName As String = ""

    Private NameSet As Boolean = False

    ''' <summary>
    ''' Monitor locks are re-entrant per thread, so a method already holding DBLock can call another
    ''' that takes it; only other threads block.
    ''' </summary>
    Private DBLock As New Object                    ' This is a global database lock

    Private ExceptCount As Integer = 0

    Private In_Compact As Boolean = False

    ''' <summary>
    ''' Finds the rate for StartTime by matching its weekday and time of day against rows in Rates,
    ''' and falls back to the global gEnergyRatekwh when no row matches.
    ''' </summary>
    Public Function GetEnergyRate(ByVal StartTime As DateTime, Optional ByVal EndTime As DateTime = Nothing) As Double

        ' Default result, kept when the query returns no rows.
        Dim cr As Double = gEnergyRatekwh
        Dim sSQL As String = ""
        Dim SQLConnect As SQLite.SQLiteConnection = Nothing
        Dim SQLCmd As SQLite.SQLiteCommand = Nothing
        Dim SQLReader As SQLite.SQLiteDataReader = Nothing
        Dim dow As DayOfWeek
        Dim tod As TimeSpan

        SyncLock DBLock
            Try
                SQLConnect = GetConnectionADODB(DBOpenMode.Exclusive)
                If SQLConnect Is Nothing Then
                    fDEBUG_DATABASE("Failed to get an exclusive connection to the Energy database in CreateEnergyDB")
                    ' The function returns Double, so under Option Strict Off this False becomes
                    ' 0.0 for the caller.
                    Return False
                End If

                ' DayOfWeek runs from Sunday = 0 to Saturday = 6. For example, a Wednesday (3)
                ' matches a row with Day_Start 1 and Day_End 5.
                dow = StartTime.DayOfWeek
                tod = StartTime.TimeOfDay

                SQLCmd = SQLConnect.CreateCommand

                ' A row with Everyday = 1 matches on any day, but its time window must still
                ' contain the time of day.
                sSQL = "SELECT * FROM Rates WHERE ((@dow BETWEEN Day_Start AND Day_End) OR Everyday = 1 ) "

                sSQL = sSQL & "AND (@tod BETWEEN Time_Start AND Time_End);"

                SQLCmd.CommandText = sSQL
                SQLCmd.Parameters.AddWithValue("@dow", CInt(dow))
                ' The time is sent as text, for example 14:30:00, so BETWEEN compares strings.
                ' Time_Start and Time_End must be stored in the same hh:mm:ss form, such as
                ' 07:00:00 and 22:00:00, for the range test to hold.
                SQLCmd.Parameters.AddWithValue("@tod", tod.ToString)
                SQLReader = SQLCmd.ExecuteReader()
                If (SQLReader.HasRows) Then

                    While (SQLReader.Read())
                        ' When several rows match, each read overwrites cr, so the last row the
                        ' reader returns wins.
                        cr = SQLReader.Item("Rate")
                    End While

                End If

                SQLReader.Close()
            Catch e As SQLiteException
                WriteMon("Database", "SQL Error in getting energy rate: " & Erl() & ", = " & e.Message, "", 0, "BravoBex", 0, True, 0, 0)

                ' On a database error the result is 0, not the default rate, so callers get 0 for
                ' both "failed" and a stored zero rate.
                Return 0
            Catch ex As Exception
                WriteMon("Database", "General Exception Error getting energy rate: " & Erl() & ", = " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Return 0
            Finally
                ' Runs before the SyncLock is released, so the connection is closed before another
                ' thread can open one.
                If SQLCmd IsNot Nothing Then
                    SQLCmd.Dispose()
                End If
                If SQLConnect IsNot Nothing Then
                    SQLConnect.Close()
                    SQLConnect.Dispose()
                End If
            End Try
        End SyncLock

        Return cr

    End Function

    ''' <summary>
    ''' Builds a new schema and returns True only when every statement succeeds. No transaction is
    ''' used, so a failure partway leaves the tables already created in place and returns False.
    ''' This method does not take DBLock.
    ''' </summary>
    Public Function CreateEnergyDB(ByVal dbname As String) As Boolean
        Dim sSQL As String = ""
        dbname = FixPath(dbname)

        ' Stored before any connection is tried, so the path is recorded even if creation fails.
        mDBFileName = dbname


        Dim SQLConnect As SQLite.SQLiteConnection = Nothing
        Dim SQLCmd As SQLite.SQLiteCommand = Nothing

        fDEBUG_DATABASE("Create Energy DB: " & dbname)
        Try

            SQLConnect = GetConnectionADODB(DBOpenMode.Exclusive)
            If SQLConnect Is Nothing Then
                fDEBUG_DATABASE("Failed to get an exclusive connection to the Energy database in CreateEnergyDB")
                Return False
            End If

            ' Control holds one row; ID and Database_Version are both UNIQUE.
            sSQL = "CREATE TABLE [Control]("
            sSQL &= "[ID] integer NOT NULL UNIQUE,"
            sSQL &= "[Database_Version] integer NOT NULL UNIQUE"
            sSQL &= ");"

            SQLCmd = SQLConnect.CreateCommand

            SQLCmd.CommandText = sSQL

            SQLCmd.ExecuteNonQuery()
            SQLCmd.Dispose()

            sSQL = "INSERT INTO [Control] ("
            sSQL &= "[ID],[Database_Version]"
            sSQL &= ") VALUES ("
            ' Version 102 marks the freshly created layout. GetDBVersion reads it back from row ID
            ' 1, and AlterEnergyDB later overwrites it with 103.
            sSQL &= "1, 102"
            sSQL &= ");"

            SQLCmd = SQLConnect.CreateCommand
            SQLCmd.CommandText = sSQL
            SQLCmd.ExecuteNonQuery()
            SQLCmd.Dispose()

            ' Energy gets seven columns here, ParentRef included. AlterEnergyDB adds ParentRef
            ' only when it counts six, so a database made here is skipped by that step.
            sSQL = "CREATE TABLE [Energy] ("
            sSQL &= "[dvRef] integer PRIMARY KEY NOT NULL,"
            sSQL &= "[Name] text,"
            sSQL &= "[Location] text,"
            sSQL &= "[Location2] text,"
            sSQL &= "[DateAdded] datetime NOT NULL,"
            sSQL &= "[EnergyType] integer,"
            sSQL &= "[ParentRef] integer"
            sSQL &= ");"
            ' The CREATE TABLE and its CREATE INDEX statements go in one command text, which the
            ' SQLite provider runs statement by statement.
            sSQL &= "CREATE INDEX [IX_Name] ON [Energy] ([Name]);"
            sSQL &= "CREATE INDEX [IX_Location] ON [Energy] ([Location]);"
            sSQL &= "CREATE INDEX [IX_Location_2] ON [Energy] ([Location2]);"

            SQLCmd = SQLConnect.CreateCommand
            SQLCmd.CommandText = sSQL
            SQLCmd.ExecuteNonQuery()
            SQLCmd.Dispose()


            ' Each EnergyData row is one reading for a dvRef over the Amount_Start to Amount_End
            ' interval, with its own Rate. AlterEnergyDB later backfills Rate values of 0 or 1.
            sSQL = "CREATE TABLE [EnergyData] ("
            sSQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            sSQL &= "[dvRef] integer,"
            sSQL &= "[Direction] integer,"
            sSQL &= "[Amount] real,"
            sSQL &= "[Amount_Start] datetime NOT NULL,"
            sSQL &= "[Amount_End] datetime NOT NULL,"
            sSQL &= "[Duration] integer,"
            sSQL &= "[Rate] real,"
            sSQL &= "[UserCode] integer"
            sSQL &= ");"
            sSQL &= "CREATE INDEX [IX_Ref] ON [EnergyData] ([dvRef]);"
            sSQL &= "CREATE INDEX [IX_AStart] ON [EnergyData] ([Amount_Start]);"
            sSQL &= "CREATE INDEX [IX_AEnd] ON [EnergyData] ([Amount_End]);"


            SQLCmd = SQLConnect.CreateCommand
            SQLCmd.CommandText = sSQL
            ' This last command is not disposed inline; the Finally block disposes whichever
            ' command SQLCmd refers to at that point.
            SQLCmd.ExecuteNonQuery()

        Catch e As SQLiteException
            WriteMon("Database", "SQL Error creating ENERGY database on " & Erl() & ", = " & e.Message, "", 0, "BravoBex", 0, True, 0, 0)
            Return False
        Catch ex As Exception
            WriteMon("Database", "General Exception Error creating ENERGY database on " & Erl() & ", = " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
            Return False
        Finally
            If Not (SQLCmd Is Nothing) Then
                SQLCmd.Dispose()
            End If

            If SQLConnect IsNot Nothing Then
                SQLConnect.Close()
                SQLConnect.Dispose()
            End If
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Creates the Rates table that GetEnergyRate queries, using the caller's open connection,
    ''' which stays open for the caller to close. Any error is swallowed, so the caller cannot tell
    ''' whether the table was made.
    ''' </summary>
    Public Sub CreateRateTable(ByRef SQLconnect As SQLite.SQLiteConnection)
        Dim SQLCmd As SQLite.SQLiteCommand = Nothing

        Try
            Dim sSQL As String = ""
            sSQL = "CREATE TABLE [Rates] ("
            sSQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            ' Day_Start and Day_End hold DayOfWeek numbers (0–6). Time_Start and Time_End hold
            ' time-of-day text compared with TimeSpan strings.
            sSQL &= "[Day_Start] integer,"
            sSQL &= "[Day_End] integer,"
            sSQL &= "[Time_Start] datetime NOT NULL,"
            sSQL &= "[Time_End] datetime NOT NULL,"
            sSQL &= "[Rate] real,"
            sSQL &= "[Everyday] integer"
            sSQL &= ");"


            SQLCmd = SQLconnect.CreateCommand
            SQLCmd.CommandText = sSQL
            SQLCmd.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            SQLCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Creates the GraphData table on the caller's connection. Dates are kept as text and the
    ''' device list as a text dvRefs column. Errors are swallowed as in the other Create*Table
    ''' helpers.
    ''' </summary>
    Public Sub CreateGraphDataTable(ByRef SQLconnect As SQLite.SQLiteConnection)
        Dim SQLCmd As SQLite.SQLiteCommand = Nothing

        Try
            Dim sSQL As String = ""
            sSQL = "CREATE TABLE [GraphData] ("
            sSQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            sSQL &= "[Name] text,"
            sSQL &= "[Type] integer,"
            sSQL &= "[Interval] integer,"
            sSQL &= "[StartDate] text,"
            sSQL &= "[EndDate] text,"
            sSQL &= "[GoBack] integer,"
            sSQL &= "[gbInterval] integer,"
            sSQL &= "[Timespan] integer,"
            sSQL &= "[tsInterval] integer,"
            sSQL &= "[FirstOf] integer,"
            sSQL &= "[DynamicCalc] integer,"
            sSQL &= "[dvRefs] text,"
            sSQL &= "[Width] integer,"
            sSQL &= "[Height] integer,"
            sSQL &= "[MobileWidth] integer,"
            sSQL &= "[MobileHeight] integer,"
            sSQL &= "[DefaultGraph] integer,"
            sSQL &= "[YAxis] integer,"
            sSQL &= "[IsLocked] integer,"
            sSQL &= "[IsVisible] integer"

            sSQL &= ");"

            SQLCmd = SQLconnect.CreateCommand
            SQLCmd.CommandText = sSQL
            SQLCmd.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            SQLCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Creates the Graphs table on the caller's connection. A failure is silent, and AlterEnergyDB
    ''' still reports the table as added.
    ''' </summary>
    Public Sub CreateGraphsTable(ByRef SQLconnect As SQLite.SQLiteConnection)
        Dim SQLCmd As SQLite.SQLiteCommand = Nothing

        Try
            Dim sSQL As String = ""
            sSQL = "CREATE TABLE [Graphs] ("
            sSQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            sSQL &= "[Name] text,"
            sSQL &= "[DefaultGraph] integer,"
            sSQL &= "[IsLocked] integer,"
            sSQL &= "[IsVisible] integer,"
            sSQL &= "[MultiLayered] integer,"
            sSQL &= "[dvRefs] text"
            sSQL &= ");"

            SQLCmd = SQLconnect.CreateCommand
            SQLCmd.CommandText = sSQL
            SQLCmd.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            SQLCmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Creates LinkedGraphs, which stores PrimaryID/LinkedID pairs, on the caller's connection.
    ''' Errors are swallowed.
    ''' </summary>
    Public Sub CreateLinkedGraphsTable(ByRef SQLconnect As SQLite.SQLiteConnection)
        Dim SQLCmd As SQLite.SQLiteCommand = Nothing

        Try
            Dim sSQL As String = ""
            sSQL = "CREATE TABLE [LinkedGraphs] ("
            sSQL &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
            sSQL &= "[PrimaryID] integer,"
            sSQL &= "[LinkedID] integer"
            sSQL &= ");"

            SQLCmd = SQLconnect.CreateCommand
            SQLCmd.CommandText = sSQL
            SQLCmd.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            SQLCmd.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Returns True only when a read-write connection cannot be opened. It never inspects the
    ''' file's contents, so a damaged file that still opens reports False.
    ''' </summary>
    Public Function DB_Is_Malformed() As Boolean

        ' Just check if we can open the DB and assume it is OK - takes too long otherwise
        ' if this is malformed, we cannot insert new rows 
        SyncLock DBLock
            Dim checkConn As SQLiteConnection = GetConnectionADODB(DBOpenMode.ReadWrite)
            ' Returning from inside SyncLock still releases DBLock.
            If checkConn Is Nothing Then Return True ' It is if the connection fails
            checkConn.Close()
            checkConn.Dispose()
            Return False
        End SyncLock

    End Function


    ''' <summary>
    ''' Upgrades an existing database in place and returns a pipe-delimited log of what changed,
    ''' e.g. "|Altered||Added Rates|". It returns "|Error|" when no connection opens. An empty
    ''' string means no column or table was added; the version stamp is not logged. Each step has
    ''' its own Try with an empty Catch, so a failing step does not stop the later ones.
    ''' </summary>
    Public Function AlterEnergyDB() As String

        fDEBUG_DATABASE("AlterEnergyDB")
        Dim SQLConnect As SQLiteConnection = Nothing
        Dim SQLCmd As SQLiteCommand = Nothing
        Dim SQLCmd2 As SQLiteCommand = Nothing
        Dim SQLReader As SQLite.SQLiteDataReader = Nothing
        Dim processed As String = ""
        ' These flags start True, meaning "must be created"; the sqlite_master scan clears each
        ' one whose table exists. istoredata stands for GraphData.
        Dim newtable As Boolean = True
        Dim istoredata As Boolean = True
        Dim newlinkedgraphs As Boolean = True
        Dim newgraphs As Boolean = True

        Dim sSQL As String
        SyncLock DBLock                             ' Will block on other threads trying to alter or access the database

            SQLConnect = GetConnectionADODB(DBOpenMode.ReadWrite)
            If SQLConnect Is Nothing Then Return "|Error|"

            Try

                Try
                    SQLCmd = SQLConnect.CreateCommand
                    sSQL = "SELECT * FROM Energy LIMIT 1" ' only Grab 1 for now
                    SQLCmd.CommandText = sSQL
                    SQLReader = SQLCmd.ExecuteReader
                    ' FieldCount is the number of columns in the SELECT * result, which is how the
                    ' current table layout is detected.
                    Dim energyCols As Integer = SQLReader.FieldCount
                    SQLReader.Close()
                    ' Six columns is the Energy layout without ParentRef. After the ALTER the
                    ' count is 7, so later runs skip this step.
                    If energyCols = 6 Then
                        Try
                            sSQL = "ALTER TABLE Energy ADD COLUMN ParentRef integer;"
                            SQLCmd2 = SQLConnect.CreateCommand
                            SQLCmd2.CommandText = sSQL
                            SQLCmd2.ExecuteNonQuery()
                            processed = processed & "|Altered|"
                        Catch ex As Exception

                        Finally
                            SQLCmd2.Dispose()
                        End Try

                    End If
                Catch ex As Exception

                Finally
                    SQLCmd.Dispose()
                End Try

                Try
                    SQLCmd = SQLConnect.CreateCommand
                    sSQL = "SELECT * FROM control LIMIT 1" ' only Grab 1 for now
                    SQLCmd.CommandText = sSQL
                    SQLReader = SQLCmd.ExecuteReader
                    Dim controlCols As Integer = SQLReader.FieldCount
                    SQLReader.Close()
                    ' Two columns is Control as CreateEnergyDB makes it (ID, Database_Version).
                    ' CCUpdated takes it to three, so this runs at most once per database.
                    If controlCols = 2 Then
                        Try
                            sSQL = "ALTER TABLE control ADD COLUMN CCUpdated integer;"
                            SQLCmd2 = SQLConnect.CreateCommand
                            SQLCmd2.CommandText = sSQL
                            SQLCmd2.ExecuteNonQuery()
                            processed = processed & "|Control Altered|"
                        Catch ex As Exception

                        Finally
                            SQLCmd2.Dispose()
                        End Try
                    End If
                Catch ex As Exception

                Finally
                    SQLCmd.Dispose()
                End Try

                Try
                    ' One-time backfill guarded by the RateUpdated config flag. EnergyData rows
                    ' whose Rate is 1 or 0 get the configured rate, defaulting to .13. The flag is
                    ' saved only after the UPDATE succeeds, so a failed update is retried on the
                    ' next call.
                    If Not CBool(GetConfigSetting("", "Settings", "RateUpdated", CStr(False))) Then
                        Dim rate As Double = Convert.ToDouble(GetConfigSetting("", "Settings", "gEnergyRatekwh", ".13"))
                        SQLCmd = SQLConnect.CreateCommand
                        sSQL = "UPDATE EnergyData SET Rate = @rate WHERE Rate = 1 OR Rate = 0"
                        SQLCmd.CommandText = sSQL
                        SQLCmd.Parameters.AddWithValue("@rate", rate)
                        SQLCmd.ExecuteNonQuery()
                        SaveConfigSetting("", "Settings", "RateUpdated", True, False, "")
                    End If
                Catch ex As Exception

                Finally
                    SQLCmd.Dispose()
                End Try

                Try
                    SQLCmd = SQLConnect.CreateCommand
                    ' Each table name returned below clears its flag; any table not listed is
                    ' created afterwards.
                    sSQL = "SELECT name FROM sqlite_master WHERE type='table' AND name='Rates' or name='GraphData' or name='LinkedGraphs' or name='Graphs';"
                    SQLCmd.CommandText = sSQL
                    SQLReader = SQLCmd.ExecuteReader
                    If SQLReader.HasRows Then
                        While SQLReader.Read
                            Select Case SQLReader.Item("name")
                                Case "Rates" : newtable = False
                                Case "Graphs" : newgraphs = False
                                Case "GraphData" : istoredata = False
                                Case "LinkedGraphs" : newlinkedgraphs = False
                            End Select
                        End While
                    End If
                Catch ex As Exception

                Finally
                    SQLReader.Close()
                    SQLCmd.Dispose()
                End Try

                ' The tables are created on this same connection while DBLock is still held, so no
                ' other caller sees a half-upgraded schema.
                If newtable Then
                    CreateRateTable(SQLConnect)
                    processed = processed & "|Added Rates|"
                End If

                If newgraphs Then
                    CreateGraphsTable(SQLConnect)
                    processed = processed & "|Added Graphs|"
                End If

                If newlinkedgraphs Then
                    CreateLinkedGraphsTable(SQLConnect)
                    processed = processed & "|Added LinkedGraphs|"
                End If

                If istoredata Then
                    CreateGraphDataTable(SQLConnect)
                    processed = processed & "|Added GraphData|"
                    ' Default graph rows are written only when GraphData was just created, so
                    ' later runs do not seed them again.
                    SaveDefaultGraphData(SQLConnect)
                End If

                Try
                    ' The version is set to 103 on every call, whatever changed, and this is not
                    ' added to the returned log.
                    sSQL = "UPDATE control SET database_version=103;"
                    SQLCmd = SQLConnect.CreateCommand
                    SQLCmd.CommandText = sSQL
                    SQLCmd.ExecuteNonQuery()
                Catch ex As Exception

                Finally
                    SQLCmd.Dispose()
                End Try

            Catch e As SQLiteException
                ' Most steps swallow their own errors, so "|Error|" is appended only for
                ' exceptions raised outside those inner Try blocks.
                WriteMon("Database", "SQLite Exception altering ENERGY database: " & e.Message, "", 0, "BravoBex", 0, True, 0, 0)
                processed = processed & "|Error|"
            Catch ex As Exception
                WriteMon("Database", "General Exception Error altering ENERGY database: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                processed = processed & "|Error|"
            Finally
                ' The connection is closed here, before DBLock is released at End SyncLock.
                SQLConnect.Close()
                SQLConnect.Dispose()
            End Try

        End SyncLock

        Return processed ' The total process made changes

    End Function

    ''' <summary>
    ''' Runs VACUUM, which rebuilds the database file, while holding DBLock, so every other database
    ''' call blocks until it finishes. Returns True on success and False when no connection opens or
    ''' the command fails.
    ''' </summary>
    Public Function VacuumEnergyDB() As Boolean

        ' Logs only when the DEBUG_DATABASE bit is set in gDebug.
        If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then
            WriteDebugLog("VacuumEnergyDB)", DEBUG_DATABASE, False, False, False, False, False)
        End If

        Dim SQLConnect As SQLiteConnection = Nothing
        Dim SQLCmd As SQLiteCommand = Nothing


        SyncLock DBLock                             ' Will block on other threads trying to alter or access the database


            SQLConnect = GetConnectionADODB(DBOpenMode.ReadWrite)

            ' Returning here still releases DBLock.
            If SQLConnect Is Nothing Then Return False

            Try
                SQLCmd = SQLConnect.CreateCommand

                SQLCmd.CommandText = "VACUUM"
                SQLCmd.ExecuteNonQuery()
                Return True

            Catch e As Exception
                WriteMon("Error", "Energy Database Vacuum Error: " & e.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Return False
            Finally
                If Not (SQLCmd Is Nothing) Then
                    SQLCmd.Dispose()
                End If
                SQLConnect.Close()
                SQLConnect.Dispose()

            End Try

        End SyncLock

    End Function


    Private Sub RunAnalyze(Optional ByVal aConn As System.Data.SQLite.SQLiteConnection = Nothing)
        ' Updates the sqlite_stat1 table with table/index statistics.
        ' Run this periodically on a reasonable old database, for example one that's no longer
        ' being updated. When statistics are missing or stale, SQLite's query planner might 
        ' choose a suboptimal plan, causing queries to run very slow.
        ' Pass in an already open connection (preferred) or one will be created.

        fDEBUG_DATABASE("RunAnalyze")

        ' True only when this method opened the connection itself. A caller's connection is left
        ' open for the caller to dispose.
        Dim bConnDispose As Boolean = False
        Dim cmdSQL As System.Data.SQLite.SQLiteCommand = Nothing

        SyncLock DBLock ' serialize DB access

            Try

                If aConn Is Nothing Then

                    aConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                    bConnDispose = True

                    If aConn Is Nothing Then
                        ' Exit Sub inside Try still passes through Finally, where aConn is
                        ' Nothing, so nothing is closed.
                        Exit Sub
                    End If

                End If

                cmdSQL = aConn.CreateCommand()
                cmdSQL.CommandText = "ANALYZE;"
                cmdSQL.ExecuteNonQuery()

            Catch ex As Exception
                ' Logging is wrapped so a failure in WriteMon cannot escape from the error
                ' handler.
                Try
                    WriteMon("Error", "ANALYZE failed: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Catch
                End Try
            Finally

                If cmdSQL IsNot Nothing Then
                    cmdSQL.Dispose()
                End If

                If bConnDispose AndAlso (aConn IsNot Nothing) Then  ' If connection was passed in, the sub that calls this will dispose it
                    aConn.Close()   ' Closing in finally clause to make sure the DB connection gets closed in the event of an error.
                    aConn.Dispose()
                End If

            End Try

        End SyncLock
    End Sub


    ' ----------------------------------------------------------
    ' FOR DEBUGGING 
    ' ----------------------------------------------------------
    Public Sub LogExplainQueryPlan(sql As String, Optional aConn As System.Data.SQLite.SQLiteConnection = Nothing)
        ' ---------------------------------------------------------------------------------
        ' Purpose: Print SQLite query plan for a given SELECT statement.
        ' Inputs : sql   - SELECT (or other) SQL statement to analyze.
        '          aConn - existing open SQLiteConnection or Nothing to open/close here.
        ' Remarks: This does not modify your database. It simply runs EXPLAIN QUERY PLAN.
        ' ---------------------------------------------------------------------------------

        If Global_Utils.StringIsNullOrEmpty(sql) Then Exit Sub

        ' Tracks ownership: the connection is closed in Finally only when it was opened here.
        Dim DBDispose As Boolean = False
        Dim SQLCmd As System.Data.SQLite.SQLiteCommand = Nothing
        Dim SQLReader As System.Data.SQLite.SQLiteDataReader = Nothing

        SyncLock DBLock

            Try
                ' Ensure we have a connection
                If aConn Is Nothing Then
                    ' Read mode is enough because EXPLAIN QUERY PLAN only prepares the statement.
                    aConn = GetConnectionADODB(DBOpenMode.Read)
                    DBDispose = True

                    If aConn Is Nothing Then
                        Global_Utils.WriteMon("Error", "LogExplainQueryPlan: failed to open DB connection", "", 0, "BravoBex", 0, True, 0, 0)
                        Exit Sub
                    End If
                End If

                SQLCmd = aConn.CreateCommand()
                ' Each row of the result is one plan step. SQLite returns the columns id, parent,
                ' notused and detail.
                SQLCmd.CommandText = "EXPLAIN QUERY PLAN " & sql

                Global_Utils.WriteMon("Energy DB", SQLCmd.CommandText, "", 0, "BravoBex", 0, True, 0, 0)
                SQLReader = SQLCmd.ExecuteReader()

                If SQLReader Is Nothing Then
                    Global_Utils.WriteMon("Energy DB", "EXPLAIN returned no rows", "", 0, "BravoBex", 0, True, 0, 0)
                    Exit Sub
                End If

                Dim line As System.Text.StringBuilder = New System.Text.StringBuilder()

                ' Each plan row is written as "name=value" pairs joined by ", ", e.g. "id=2,
                ' parent=0, notused=0, detail=SCAN Energy".
                While SQLReader.Read()

                    line.Clear()

                    For i As Integer = 0 To SQLReader.FieldCount - 1

                        Dim colName As String = String.Empty

                        ' If a column name cannot be read, the label falls back to its index, e.g.
                        ' "col3".
                        Try
                            colName = SQLReader.GetName(i)
                        Catch
                            colName = "col" & i.ToString()
                        End Try

                        ' Database NULLs are printed as the word NULL instead of an empty value.
                        Dim val As String = If(SQLReader.IsDBNull(i), "NULL", Convert.ToString(SQLReader.GetValue(i)))

                        line.Append(colName & "=" & val)

                        If i < SQLReader.FieldCount - 1 Then
                            line.Append(", ")
                        End If

                    Next

                    Global_Utils.WriteMon("Energy DB", line.ToString(), "", 0, "BravoBex", 0, True, 0, 0)

                End While

            Catch ex As Exception

                Global_Utils.WriteMon("Error", "LogExplainQueryPlan failed: " & ex.Message & " SQL=" & sql, "", 0, "BravoBex", 0, True, 0, 0)

            Finally

                ' Close is wrapped so a failure while closing does not skip disposing the command
                ' and connection.
                If SQLReader IsNot Nothing Then
                    Try
                        SQLReader.Close()
                    Catch
                    End Try
                    SQLReader.Dispose()
                End If

                If SQLCmd IsNot Nothing Then
                    SQLCmd.Dispose()
                End If

                If DBDispose AndAlso (aConn IsNot Nothing) Then
                    Try
                        aConn.Close()
                    Catch
                    End Try
                    aConn.Dispose()
                End If
            End Try

        End SyncLock

    End Sub


    ' This function connection to the specified database file and return the version number if available
    Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer

        ' Defaults to -1. It stays -1 when there is no connection, no Control row with ID 1, a
        ' non-numeric version, a stored 0, or any exception. A stored 103 returns 103 and clears
        ' InvalidDatabase.
        Dim ver As Short = -1

        ' Assumed invalid until a database_version column is actually read. It stays True on every
        ' early return, including when no row matches.
        InvalidDatabase = True


        Dim SQLConnect As SQLite.SQLiteConnection = Nothing
        Dim SQLCmd As SQLite.SQLiteCommand = Nothing
        Dim SQLReader As SQLite.SQLiteDataReader = Nothing

        ' Never check if malformed in this routine since during check we cannot call sqliteconnect (recursive locks)
        SyncLock DBLock

            SQLConnect = GetConnectionADODB(DBOpenMode.Read)

            If SQLConnect Is Nothing Then Return -1

            Try
                SQLCmd = SQLConnect.CreateCommand

                SQLCmd.CommandText = "select database_version from Control WHERE ID = 1"
                SQLReader = SQLCmd.ExecuteReader()

                If SQLReader.HasRows = True Then
                    While SQLReader.Read()

                        For fieldcount As Integer = 0 To SQLReader.FieldCount - 1

                            ' The column is found by a case-insensitive name match rather than by
                            ' position.
                            If SQLReader.GetName(fieldcount).ToLower = "database_version" Then
                                InvalidDatabase = False
                                If IsNumeric(SQLReader.Item(fieldcount)) Then
                                    ' CShort overflows for values above 32767. The
                                    ' OverflowException is caught below, and the method returns
                                    ' -1.
                                    ver = CShort(SQLReader.GetInt32(fieldcount))
                                    ' A stored 0 is treated the same as an unknown version.
                                    If ver = 0 Then
                                        ver = -1
                                    End If
                                Else
                                    ver = -1
                                End If

                            End If

                        Next fieldcount

                    End While

                    SQLReader.Close()
                    Return ver

                Else
                    SQLReader.Close()
                    ' not a valid database
                    Return ver
                End If
            Catch ex As Exception
                ' Any failure, such as a missing Control table, returns -1. InvalidDatabase stays
                ' True unless the version column was already reached.
                Return -1
            Finally
                ' Runs on every Return path inside Try, so the connection is closed before DBLock
                ' is released.
                SQLCmd.Dispose()
                SQLConnect.Close()
                SQLConnect.Dispose()
            End Try

        End SyncLock

    End Function


End Class
End Namespace
