' Stores time-stamped samples for integer refs in a SQLite file, together with a one-row Control
' table that records the schema version. Every public operation takes the SyncOBJ lock and opens a
' fresh connection through GetConnectionADODB. That helper creates the file if it is missing,
' retries failed opens, and switches writable connections to WAL before the statement runs; each
' operation closes the connection in its Finally. SetDB or CreateHistoryDB must set the path
' before any other call, and GetDBVersion followed by AlterHistoryDB brings an older file up to
' DBVER. Failures are logged rather than thrown: writes return False or 0, and reads return empty
' lists or zero. The chart and state queries read ordered rows and reduce them in memory.
Imports System.Data.SQLite
Imports System.Runtime.InteropServices

Namespace SyvoNia.AlvoTra

#Region "History DB"
    ''' <summary>
    ''' Each instance serialises only its own calls through its own SyncOBJ, so callers that need
    ''' that serialisation must share one instance per database file.
    ''' </summary>
    Friend Class HistoryDatabase

        ''' <summary>
        ''' Every call opens a new connection, so this flag makes the "Opening" monitor line appear
        ''' on the first open of each instance and not on every query.
        ''' </summary>
        Private bWroteDBName As Boolean = False
        Private gDBFileNamePrev As String = ""
        ''' <summary>
        ''' The path used by every connection. SetDB stores it as given and CreateHistoryDB stores
        ''' it after FixPath; GetConnectionADODB applies FixPath again on each open.
        ''' </summary>
        Private mDBFileName As String = ""
        Private NameSet As Boolean = False
        ''' <summary>
        ''' Held for the whole of every public operation, including the connection retries, so no
        ''' two statements from one instance ever run at the same time.
        ''' </summary>
        Private SyncOBJ As Object = New Object

        ''' <summary>
        ''' Formats the numbers that are concatenated into SQL text the same way whatever the
        ''' machine's culture is.
        ''' </summary>
        Private P As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ''' <summary>
        ''' The schema version that CreateHistoryDB writes into Control and that AlterHistoryDB
        ''' writes when it upgrades; compare GetDBVersion's result against it.
        ''' </summary>
        Public DBVER As Integer = 100

        Public JournalMode As String = ""

        ''' <summary>
        ''' Only records the path. No file is touched until the next operation opens a connection;
        ''' that open creates an empty file with no tables if none exists, and tables come only from
        ''' CreateHistoryDB.
        ''' </summary>
        Public Sub SetDB(sDatapath As String)
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then
                WriteDebugLog("History SetDB(" & sDatapath & ")", DEBUG_DATABASE, False, False, False, False, False)
            End If
            mDBFileName = sDatapath
            NameSet = True
        End Sub

        Public Function GetDB() As String
            Return mDBFileName
        End Function

        ''' <summary>
        ''' Returns a message rather than a Boolean: the fixed success text, or the exception text
        ''' on failure. The tables must not exist yet, because on a file that already has them the
        ''' first CREATE TABLE raises a SQLiteException and that message is returned.
        ''' </summary>
        Public Function CreateHistoryDB(dbname As String) As String
            Dim SQL As String = ""
            Dim ReturnString As String = "History Database Created."

            ' Later calls on this instance target the new path, even when creation fails.
            dbname = FixPath(dbname)
            mDBFileName = dbname
            fDEBUG_DATABASE("Create History DB: " & dbname)

            SyncLock SyncOBJ
                Dim command As SQLiteCommand = Nothing
                Dim conn As SQLiteConnection = Nothing

                ' Exclusive produces the same read-write connection string as ReadWrite in
                ' GetConnectString. If the file is missing, GetConnectionADODB creates it empty
                ' before the tables are added here.
                conn = GetConnectionADODB(DBOpenMode.Exclusive)

                If conn Is Nothing Then
                    Return "Error creating/opening exclusive access to the history database."
                End If

                Try
                    ' Control is meant to hold a single row with ID 1, which GetDBVersion reads
                    ' and AlterHistoryDB updates.
                    SQL = "CREATE TABLE [Control]("
                    SQL &= "[ID] integer NOT NULL UNIQUE,"
                    SQL &= "[Database_Version] integer NOT NULL UNIQUE);"

                    command = conn.CreateCommand()
                    command.CommandText = SQL
                    command.ExecuteNonQuery()

                    command.Dispose()

                    SQL = "INSERT INTO [Control] ([ID],[Database_Version]) "
                    SQL &= "VALUES (1, " & DBVER.ToString(P) & ");"

                    command = conn.CreateCommand()
                    command.CommandText = SQL
                    command.ExecuteNonQuery()

                    command.Dispose()

                    ' History has no declared key, so identical rows may coexist; DeleteRecord
                    ' tells them apart by the implicit rowid. Bit 1 of flags is
                    ' HistoryFlags.ValueInvalid.
                    SQL = "CREATE TABLE [History] ("
                    SQL &= "[ref] integer NOT NULL,"
                    SQL &= "[ts] integer NOT NULL,"
                    SQL &= "[value] real,"
                    SQL &= "[str] text,"
                    SQL &= "[flags] integer NOT NULL DEFAULT 0);"
                    ' The (ref, ts) index serves every per-ref range query and the ref-to-ref walk
                    ' in GetRefsWithHistory; the ts index serves DeleteOlderThan across all refs.
                    SQL &= "CREATE INDEX [IX_History_ref_ts] ON [History] ([ref], [ts]);"
                    SQL &= "CREATE INDEX [IX_History_ts] ON [History] ([ts]);"

                    ' The table and both indexes are sent as one command text, and
                    ' System.Data.SQLite runs the statements in sequence.
                    command = conn.CreateCommand()
                    command.CommandText = SQL
                    command.ExecuteNonQuery()

                    Return ReturnString

                Catch ex As SQLiteException
                    WriteMon("Database", "SQL Error creating HISTORY database on " & Erl().ToString & ", = " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return ex.Message
                Catch ex As Exception
                    WriteMon("Database", "General Exception Error creating HISTORY database on " & Erl().ToString & ", = " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return ex.Message
                Finally
                    If Not command Is Nothing Then
                        command.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try

            End SyncLock

        End Function

        ''' <summary>
        ''' Changes no table. It only rewrites the stored version. For example, fromVersion 90 with
        ''' DBVER 100 sets the Control row to 100 and returns True. A fromVersion of 100 or more
        ''' returns True without opening the file.
        ''' </summary>
        Public Function AlterHistoryDB(fromVersion As Integer) As Boolean
            If fromVersion >= DBVER Then
                Return True
            End If

            SyncLock SyncOBJ

                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing

                conn = GetConnectionADODB(DBOpenMode.ReadWrite)

                If conn Is Nothing Then
                    Return False
                End If

                Try

                    cmd = conn.CreateCommand
                    ' If Control has no row with ID 1, this updates nothing and the method still
                    ' reports success.
                    cmd.CommandText = "UPDATE [Control] SET [Database_Version] = " & DBVER.ToString(P) & " WHERE [ID] = 1"
                    cmd.ExecuteNonQuery()

                    WriteMon("History", "The history database was updated from version " & fromVersion.ToString(P) & " to " & DBVER.ToString(P) & ".", "", 0, "BravoBex", 0, True, 0, 0)
                    Return True

                Catch ex As Exception
                    WriteMon("Error", "Exception updating the history database schema: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return False
                Finally
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock

        End Function

        ''' <summary>
        ''' Returns -1 when the open fails, when row ID 1 is absent, when its value is 0 or not
        ''' numeric, or when the query throws. InvalidDatabase starts True and becomes False only
        ''' once a column named database_version (any case) is seen, so a missing Control table
        ''' leaves it True. A stored value above 32767 makes CShort throw, which also yields -1.
        ''' </summary>
        Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Short
            Dim ReturnDBVer As Short = -1

            InvalidDatabase = True
            Dim conn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            Dim reader As SQLiteDataReader = Nothing

            SyncLock SyncOBJ

                conn = GetConnectionADODB(DBOpenMode.Read)

                If conn Is Nothing Then
                    Return ReturnDBVer
                End If

                Try
                    cmd = conn.CreateCommand()
                    ' Selects every column and then matches by name, so the position of
                    ' Database_Version in the table does not matter.
                    cmd.CommandText = "select * from Control WHERE ID = 1"
                    reader = cmd.ExecuteReader

                    If reader.HasRows Then
                        While reader.Read()
                            For i As Integer = 0 To reader.FieldCount - 1
                                If reader.GetName(i).ToLower = "database_version" Then
                                    InvalidDatabase = False
                                    If IsNumeric(reader(i)) Then
                                        ReturnDBVer = CShort(reader(i))
                                        ' A stored 0 is reported the same way as a missing
                                        ' version.
                                        If ReturnDBVer = 0 Then ReturnDBVer = -1
                                    Else
                                        ReturnDBVer = -1
                                    End If
                                End If
                            Next
                        End While
                    End If

                    reader.Close()
                    Return ReturnDBVer

                Catch ex As Exception
                    fDEBUG_DATABASE("History GetDBVersion: " & ex.Message)
                    Return -1
                Finally
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock

        End Function

        ' For History DB
        Private Function GetConnectionADODB(Mode As DBOpenMode) As SQLiteConnection
            ' Returns an open connection that the caller must close and dispose, or Nothing after
            ' logging the failure. Read gives a read-only connection and every other mode gives a
            ' read-write one. A missing file is created, together with its directory, and opened
            ' writable whatever Mode was asked for.
            Dim dbFile As String = ""
            Dim ReadOnly_Renamed As Boolean
            Dim ErrCount As Integer
            Dim DBDeletedJournal As Boolean
            Dim conn As SQLiteConnection = Nothing

            If Mode = DBOpenMode.Read Then
                ReadOnly_Renamed = True
            Else
                ReadOnly_Renamed = False
            End If

            ' FixPath is applied on every open, so a raw path stored by SetDB is normalised here.
            dbFile = FixPath(mDBFileName)

            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then
                WriteDebugLog("History GetADOConnection: " & dbFile, DEBUG_DATABASE, False, False, False, False, False)
            End If

            ' Retry policy: the first four failed opens each sleep 5 seconds and go round again.
            ' The fifth failure waits once more and tries again, and a failure
            ' after that returns Nothing. Every caller holds SyncOBJ through this loop, so other
            ' history calls wait for about 20 seconds or more.
            Do
                Try
                    conn = New SQLiteConnection()

                    ' Chooses between opening an existing file with the retry policy and creating
                    ' a new one without any retry.
                    If FileExists(dbFile) Then
                        'db file exists
                        If Not bWroteDBName Or (gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "") Then
                            WriteMon("Database", "Opening (Mode=" & IIf(ReadOnly_Renamed, "Read Only", "Read/Write") & ") up BravoBex HISTORY database " & dbFile, "", 0, "BravoBex", 0, True, 0, 0)
                            bWroteDBName = True
                        End If
                        Try
                            conn.ConnectionString = GetConnectString(dbFile, ReadOnly_Renamed)
                            conn.Open()
                            ' Journal-mode failures are caught inside ApplyJournalMode, so they
                            ' never count as a failed open or trigger a retry.
                            ApplyJournalMode(conn, ReadOnly_Renamed)
                        Catch ex As Exception
                            If ErrCount < 4 Then
                                WriteMon("Warning", "History Database failed to open, waiting then retrying..." & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                Threading.Thread.Sleep(5000)
                                ErrCount += 1
                                Continue Do
                            ElseIf Not DBDeletedJournal Then
                                ' the rollback journal is kept so SQLite can recover from it; wait once more
                                Threading.Thread.Sleep(5000)
                                DBDeletedJournal = True
                                Continue Do
                            Else
                                WriteMon("Error", "History Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                Return Nothing
                            End If
                        End Try
                        ' Reached only after Open succeeded; each failure above either loops again
                        ' through Continue Do or returns Nothing.
                        Return conn
                    Else
                        'new db, create it
                        Try
                            ' The create branch always builds a writable connection string,
                            ' regardless of Mode.
                            conn.ConnectionString = GetConnectString(dbFile, False)
                            Dim dir As String = IO.Path.GetDirectoryName(dbFile)
                            If Not IO.Directory.Exists(dir) Then
                                IO.Directory.CreateDirectory(dir)
                            End If
                            ' CreateFile makes an empty database with no tables. Any failure in
                            ' this branch returns Nothing at once, with none of the retries used
                            ' for existing files.
                            SQLiteConnection.CreateFile(dbFile)
                            conn.Open()
                            ApplyJournalMode(conn, False)
                            Return conn
                        Catch ex As Exception
                            WriteMon("Error", "History database failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                            Return Nothing
                        End Try
                    End If
                Catch ex As Exception
                    WriteMon("Error", "History GetConnection error " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return Nothing
                End Try
            Loop

        End Function

        ''' <summary>
        ''' Runs only on writable connections. SQLite keeps WAL mode in the file once it is set, so
        ''' later read-only opens also use WAL. A failure here is only logged and the connection is
        ''' still used.
        ''' </summary>
        Private Sub ApplyJournalMode(ByRef aConn As SQLiteConnection, bReadOnly As Boolean)
            If Not bReadOnly Then
                Dim cmd As SQLiteCommand = Nothing
                Try
                    cmd = aConn.CreateCommand
                    cmd.CommandText = "PRAGMA journal_mode=WAL"
                    Dim o As Object = cmd.ExecuteScalar()
                    If o IsNot Nothing Then
                        JournalMode = Convert.ToString(o).ToLower
                    End If
                Catch ex As Exception
                    fDEBUG_DATABASE("History ApplyJournalMode: " & ex.Message)
                Finally
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Builds "data source=&lt;path after
        ''' FixPath&gt;;useutf16encoding=True;synchronous=Normal;read only=True" or the same string
        ''' ending in False. For an empty name it returns "", which the caller then assigns as the
        ''' connection string.
        ''' </summary>
        Private Function GetConnectString(DBFile As String, bReadOnly As Boolean) As String
            If String.IsNullOrEmpty(DBFile) Then
                WriteMon("Error", "HISTORY DB Connection string cannot be generated with a null file name.", "", 0, "BravoBex", 0, True, 0, 0)
                fDEBUG_DATABASE("HISTORY DB Connection string was called with a null database file name.")
                Return ""
            End If
            If bReadOnly Then
                Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Normal;read only=True"
            End If
            Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Normal;read only=False"
        End Function

        ''' <summary>
        ''' Returns True for a Nothing or empty list without opening the file. Entries that are
        ''' Nothing are skipped. Either every row is stored or none is.
        ''' </summary>
        Friend Function AddRecords(ByRef colRecords As List(Of HistoryRecord)) As Boolean
            If colRecords Is Nothing OrElse colRecords.Count = 0 Then
                Return True
            End If

            Dim conn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing

            SyncLock SyncOBJ
                conn = GetConnectionADODB(DBOpenMode.ReadWrite)

                If conn Is Nothing Then
                    Return False
                End If

                Dim trans As SQLiteTransaction = Nothing
                Try
                    cmd = conn.CreateCommand

                    ' One transaction around all the inserts, so the commit below writes the batch
                    ' at once and a failure part-way leaves nothing behind.
                    trans = conn.BeginTransaction()

                    Dim sCmd As String = "INSERT INTO [History] ([ref],[ts],[value],[str],[flags]) VALUES (@ref, @ts, @value, @str, @flags)"
                    cmd.CommandText = sCmd

                    For Each rec As HistoryRecord In colRecords
                        If rec IsNot Nothing Then
                            ' The single command is reused, so the previous row's parameters are
                            ' cleared before this row's values are bound.
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@ref", rec.Ref)
                            cmd.Parameters.AddWithValue("@ts", rec.Ts)
                            ' A nullable with no value and a Nothing string are both bound as
                            ' DBNull, which stores SQL NULL.
                            If rec.Value.HasValue Then
                                cmd.Parameters.AddWithValue("@value", rec.Value.Value)
                            Else
                                cmd.Parameters.AddWithValue("@value", DBNull.Value)
                            End If
                            If rec.Str Is Nothing Then
                                cmd.Parameters.AddWithValue("@str", DBNull.Value)
                            Else
                                cmd.Parameters.AddWithValue("@str", rec.Str)
                            End If
                            cmd.Parameters.AddWithValue("@flags", rec.Flags)
                            cmd.ExecuteNonQuery()
                        End If
                    Next

                    ' Commit is reached only after every insert succeeds. If an insert throws, the
                    ' transaction is disposed uncommitted in Finally, which rolls back the rows
                    ' inserted so far.
                    trans.Commit()
                    Return True
                Catch ex As SQLiteException
                    WriteMon("Error", "SQL Exception adding record(s) to the HISTORY database(" & Erl().ToString & "): " & ex.Message & ", Code=" & ex.ErrorCode.ToString, "", 0, "BravoBex", 0, True, 0, 0)
                    Return False
                Catch ex As Exception
                    WriteMon("Error", "Exception adding record(s) to the HISTORY database(" & Erl().ToString & "): " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return False
                Finally
                    If Not trans Is Nothing Then
                        trans.Dispose()
                    End If
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns True even when no row matched. False means only that the connection failed or
        ''' the statement threw.
        ''' </summary>
        Public Function DeleteHistory(dvRef As Integer) As Boolean
            Return ExecNonQuery("DELETE FROM [History] WHERE [ref] = " & dvRef.ToString(P), "Delete (History/Ref) Error: ")
        End Function

        ''' <summary>
        ''' The comparison is strict: with cutoffTs 1000, a row at ts 999 is deleted and a row at ts
        ''' 1000 is kept.
        ''' </summary>
        Public Function DeleteOlderThan(cutoffTs As Long) As Boolean
            Return ExecNonQuery("DELETE FROM [History] WHERE [ts] < " & cutoffTs.ToString(P), "Delete (History/Date) Error: ")
        End Function

        Public Function DeleteOlderThan(dvRef As Integer, cutoffTs As Long) As Boolean
            Return ExecNonQuery("DELETE FROM [History] WHERE [ref] = " & dvRef.ToString(P) & " AND [ts] < " & cutoffTs.ToString(P), "Delete (History/Ref+Date) Error: ")
        End Function

        ''' <summary>
        ''' Deleted pages go onto SQLite's free list, so the file does not shrink until VacuumDB
        ''' runs; GetSizeWithoutFreePages leaves those pages out of its count.
        ''' </summary>
        Public Function DeleteAll() As Boolean
            Return ExecNonQuery("DELETE FROM [History]", "Delete (History/All) Error: ")
        End Function

        ''' <summary>
        ''' Deletes at most one row that matches every field. The subquery picks a single rowid, so
        ''' with two identical rows each call removes one of them. Returns the number of rows
        ''' deleted, 0 or 1, and also returns 0 on any failure.
        ''' </summary>
        Public Function DeleteRecord(dvRef As Integer, ts As Long, value As Double?, str As String, invalid As Boolean) As Integer
            SyncLock SyncOBJ
                Dim Conn As SQLiteConnection = GetConnectionADODB(DBOpenMode.ReadWrite)
                If Conn Is Nothing Then
                    Return 0
                End If

                Dim cmd As SQLiteCommand = Nothing
                Try
                    cmd = Conn.CreateCommand
                    ' NULL = NULL is not true, so we cannot simply compare value and str.
                    ' SQLite's IS works like =, except it also evaluates NULL IS NULL as true.
                    cmd.CommandText = "DELETE FROM [History] WHERE rowid = (" _
                        & "SELECT rowid FROM [History]" _
                        & " WHERE [ref] = @ref AND [ts] = @ts" _
                        & " AND [value] IS @value AND [str] IS @str AND ([flags] & 1) = @inv" _
                        & " LIMIT 1)"
                    cmd.Parameters.AddWithValue("@ref", dvRef)
                    cmd.Parameters.AddWithValue("@ts", ts)
                    cmd.Parameters.AddWithValue("@value", If(value.HasValue, CObj(value.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@str", If(str Is Nothing, CObj(DBNull.Value), str))
                    ' The condition on flags tests only bit 1, so any other flag bits on the row
                    ' do not prevent a match.
                    cmd.Parameters.AddWithValue("@inv", If(invalid, 1, 0))
                    Return cmd.ExecuteNonQuery

                Catch ex As Exception
                    WriteMon("Error", "Delete (History/Record) Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return 0
                Finally
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    Conn.Close()
                    Conn.Dispose()
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Shared runner for the deletes and the maintenance statements; it reports only success or
        ''' failure and never a row count.
        ''' </summary>
        Private Function ExecNonQuery(sCmd As String, sErrPrefix As String) As Boolean
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing

                conn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If conn Is Nothing Then
                    Return False
                End If
                Try
                    cmd = conn.CreateCommand
                    cmd.CommandText = sCmd
                    cmd.ExecuteNonQuery()
                    Return True
                Catch ex As Exception
                    WriteMon("Error", sErrPrefix & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return False
                Finally
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
        End Function

        Public Function GetSizeWithoutFreePages() As Long
            Dim Size As Long = 0

            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing
                Dim PageSize As Long = 0
                Dim FreeListCount As Long = 0

                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return 0
                End If
                Try

                    cmd = conn.CreateCommand
                    cmd.CommandText = "PRAGMA page_count"
                    Dim PageCount As Long = Convert.ToInt64(cmd.ExecuteScalar())
                    cmd.Dispose()

                    cmd = conn.CreateCommand
                    cmd.CommandText = "PRAGMA freelist_count"
                    FreeListCount = Convert.ToInt64(cmd.ExecuteScalar())
                    cmd.Dispose()

                    cmd = conn.CreateCommand
                    cmd.CommandText = "PRAGMA page_size"
                    PageSize = Convert.ToInt64(cmd.ExecuteScalar())
                    Size = (PageCount - FreeListCount) * PageSize

                Catch ex As Exception
                    WriteMon("Error", "History Database Get Size Without Free Pages Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock

            Return Size
        End Function

        ''' <summary>
        ''' VACUUM rewrites the whole file to release free-list pages, so it can take a long time
        ''' while SyncOBJ blocks every other history call.
        ''' </summary>
        Public Function VacuumDB() As Boolean
            Return ExecNonQuery("VACUUM", "History Database Vacuum Error: ")
        End Function

        ''' <summary>
        ''' ANALYZE stores index statistics that SQLite's query planner uses when choosing between
        ''' the two History indexes.
        ''' </summary>
        Public Function RunAnalyze() As Boolean
            Return ExecNonQuery("ANALYZE", "History Database Analyze Error: ")
        End Function

        ''' <summary>
        ''' The TRUNCATE checkpoint copies the WAL contents into the main file and then resets the
        ''' WAL file to zero bytes.
        ''' </summary>
        Public Function CheckpointWAL() As Boolean
            Return ExecNonQuery("PRAGMA wal_checkpoint(TRUNCATE)", "History Database Checkpoint Error: ")
        End Function

        ''' <summary>
        ''' Each step of the recursive query asks the (ref, ts) index for the next larger ref
        ''' instead of scanning every row. With stored refs 3, 3 and 7, d yields 3, then 7, then
        ''' NULL, which ends the recursion, so the result is [3, 7] in ascending order.
        ''' </summary>
        Public Function GetRefsWithHistory() As List(Of Integer)
            Dim result As New List(Of Integer)
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing
                Dim rdr As SQLiteDataReader = Nothing
                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return result
                End If

                Try
                    cmd = conn.CreateCommand
                    ' Get the set of [ref] that at least one history record references,
                    ' stepping from one ref to the next with a recursive query.
                    cmd.CommandText = "WITH RECURSIVE" _
                        & " d(r) AS ( " _
                        &   "SELECT MIN([ref]) FROM [History]" _
                        &   " UNION ALL" _
                        &   " SELECT (SELECT MIN([ref]) FROM [History] WHERE [ref] > d.r)" _
                        &   " FROM d WHERE d.r IS NOT NULL)" _
                        & " SELECT r FROM d WHERE r IS NOT NULL"

                    rdr = cmd.ExecuteReader()
                    Do While rdr.Read()
                        Dim aRef As Integer = 0
                        ReadDB(aRef, rdr, 0)

                        result.Add(aRef)
                    Loop
                    rdr.Close()

                Catch ex As Exception
                    WriteMon("Error", "History GetRefsWithHistory Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                        rdr.Close()
                    End If
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return result
        End Function

        ''' <summary>
        ''' Returns the same set of refs as GetRefsWithHistory, but this query does not fix the
        ''' order of the results.
        ''' </summary>
        Public Function GetDistinctRefs() As List(Of Integer)
            Dim result As New List(Of Integer)
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing
                Dim rdr As SQLiteDataReader = Nothing

                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return result
                End If

                Try
                    cmd = conn.CreateCommand
                    cmd.CommandText = "SELECT DISTINCT [ref] FROM [History]"
                    rdr = cmd.ExecuteReader()
                    Do While rdr.Read()
                        Dim aRef As Integer = 0
                        ReadDB(aRef, rdr, 0)

                        result.Add(aRef)
                    Loop
                    rdr.Close()

                Catch ex As Exception
                    WriteMon("Error", "History GetDistinctRefs Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                        rdr.Close()
                    End If
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return result
        End Function

        ''' <summary>
        ''' Both bounds are inclusive, and the rows come back oldest first. A failure returns an
        ''' empty list, the same as a range with no data.
        ''' </summary>
        Public Function GetRecords(dvRef As Integer, startTs As Long, endTs As Long) As List(Of HistoryRecord)
            Dim result As New List(Of HistoryRecord)
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing
                Dim rdr As SQLiteDataReader = Nothing

                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return result
                End If

                Try
                    cmd = conn.CreateCommand
                    cmd.CommandText = "SELECT [ref],[ts],[value],[str],[flags] FROM [History]" _
                        & " WHERE [ref] = @ref AND [ts] >= @start AND [ts] <= @end ORDER BY [ts] ASC"
                    cmd.Parameters.AddWithValue("@ref", dvRef)
                    cmd.Parameters.AddWithValue("@start", startTs)
                    cmd.Parameters.AddWithValue("@end", endTs)
                    rdr = cmd.ExecuteReader()
                    Do While rdr.Read()
                        Dim rec As New HistoryRecord
                        ReadDB(rec.Ref, rdr, 0)
                        ReadDB(rec.Ts, rdr, 1)
                        If rdr.IsDBNull(2) Then
                            rec.Value = Nothing
                        Else
                            ' A NULL value becomes an empty nullable and a NULL str becomes
                            ' Nothing, which matches how AddRecords stores them.
                            rec.Value = rdr.GetDouble(2)
                        End If
                        If rdr.IsDBNull(3) Then
                            rec.Str = Nothing
                        Else
                            rec.Str = rdr.GetString(3)
                        End If
                        ReadDB(rec.Flags, rdr, 4)
                        result.Add(rec)
                    Loop
                    rdr.Close()

                Catch ex As Exception
                    WriteMon("Error", "History GetRecords Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                        rdr.Close()
                    End If
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return result
        End Function

        ''' <summary>
        ''' Both bounds are inclusive. Returns 0 on failure as well as when nothing matches.
        ''' </summary>
        Public Function GetRecordCountInRange(dvRef As Integer, startTs As Long, endTs As Long) As Long
            Return ExecScalarLong("SELECT COUNT(*) FROM [History]" _
                & " WHERE [ref] = " & dvRef.ToString(P) _
                & " AND [ts] >= " & startTs.ToString(P) _
                & " AND [ts] <= " & endTs.ToString(P), 0)
        End Function

        ''' <summary>
        ''' Row counts over one ref and time range, filled in by GetRangeCounts.
        ''' </summary>
        Public Class RangeCounts
            Public Total As Long
            Public WithValue As Long
            Public WithString As Long
        End Class

        ''' <summary>
        ''' WithValue counts rows that have a value or carry the invalid flag, and WithString counts
        ''' rows whose str is not NULL. For rows (value 5), (NULL value, flags 1) and (NULL value,
        ''' str "x"), the result is Total 3, WithValue 2, WithString 1.
        ''' </summary>
        Public Function GetRangeCounts(dvRef As Integer, startTs As Long, endTs As Long) As RangeCounts
            Dim result As New RangeCounts
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing
                Dim rdr As SQLiteDataReader = Nothing
                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return result
                End If

                Try
                    cmd = conn.CreateCommand
                    cmd.CommandText = "SELECT COUNT(*), SUM(CASE WHEN [value] IS NOT NULL OR ([flags] & 1) <> 0 THEN 1 ELSE 0 END), COUNT([str]) FROM [History]" _
                        & " WHERE [ref] = @ref AND [ts] >= @start AND [ts] <= @end"
                    cmd.Parameters.AddWithValue("@ref", dvRef)
                    cmd.Parameters.AddWithValue("@start", startTs)
                    cmd.Parameters.AddWithValue("@end", endTs)
                    rdr = cmd.ExecuteReader()
                    ' An aggregate query returns one row even when no rows match; SUM is NULL in
                    ' that case, and the IsDBNull check leaves the field at 0.
                    If rdr.Read() Then
                        If Not rdr.IsDBNull(0) Then
                            result.Total = rdr.GetInt64(0)
                        End If
                        If Not rdr.IsDBNull(1) Then
                            result.WithValue = rdr.GetInt64(1)
                        End If
                        If Not rdr.IsDBNull(2) Then
                            result.WithString = rdr.GetInt64(2)
                        End If
                    End If
                    rdr.Close()

                Catch ex As Exception
                    WriteMon("Error", "History GetRangeCounts Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                        rdr.Close()
                    End If
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return result
        End Function

        ' Returns one page of records for a ref and time range, most recent records first,
        ' paginated with LIMIT/OFFSET.
        Public Function GetRecordsPage(dvRef As Integer, startTs As Long, endTs As Long, offset As Integer, limit As Integer) As List(Of HistoryRecord)
            ' A limit of 0 or less returns an empty list without opening the file, and a negative
            ' offset is treated as 0. Offset 50 with limit 25 returns the 51st to 75th newest
            ' rows.
            Dim result As New List(Of HistoryRecord)
            If limit <= 0 Then
                Return result
            End If
            If offset < 0 Then
                offset = 0
            End If
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing
                Dim rdr As SQLiteDataReader = Nothing
                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return result
                End If

                Try
                    cmd = conn.CreateCommand
                    cmd.CommandText = "SELECT [ref],[ts],[value],[str],[flags] FROM [History]" _
                        & " WHERE [ref] = @ref AND [ts] >= @start AND [ts] <= @end" _
                        & " ORDER BY [ts] DESC LIMIT @limit OFFSET @offset"
                    cmd.Parameters.AddWithValue("@ref", dvRef)
                    cmd.Parameters.AddWithValue("@start", startTs)
                    cmd.Parameters.AddWithValue("@end", endTs)
                    cmd.Parameters.AddWithValue("@limit", limit)
                    cmd.Parameters.AddWithValue("@offset", offset)
                    rdr = cmd.ExecuteReader()
                    Do While rdr.Read()
                        Dim rec As New HistoryRecord
                        ReadDB(rec.Ref, rdr, 0)
                        ReadDB(rec.Ts, rdr, 1)
                        If rdr.IsDBNull(2) Then
                            rec.Value = Nothing
                        Else
                            rec.Value = rdr.GetDouble(2)
                        End If
                        If rdr.IsDBNull(3) Then
                            rec.Str = Nothing
                        Else
                            rec.Str = rdr.GetString(3)
                        End If
                        ReadDB(rec.Flags, rdr, 4)
                        result.Add(rec)
                    Loop
                    rdr.Close()

                Catch ex As Exception
                    WriteMon("Error", "History GetRecordsPage Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                        rdr.Close()
                    End If
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return result
        End Function

        ''' <summary>
        ''' A point whose Value is Nothing marks a gap produced by a row flagged invalid.
        ''' </summary>
        Public Class ChartPoint
            Public Ts As Long
            Public Value As Double? 'Nullable(Of Double)
        End Class

        ' Per-bucket reducer for GetChartSeries. Holds up to five representative rows
        ' (first / low / high / gap / last) and emits the distinct ones in timestamp order.
        ' "Gap" is the only carrier of invalid rows; they never take part in low/high.
        Private Class ChartBucketAccumulator

            ''' <summary>
            ''' Each field points to a ChartPoint created by Add, so one row can fill several roles,
            ''' such as first, low and last, as the same object.
            ''' </summary>
            Private mFirst As ChartPoint
            Private mLast As ChartPoint
            Private mLow As ChartPoint
            Private mHigh As ChartPoint
            Private mGap As ChartPoint

            ''' <summary>
            ''' Rows must arrive in timestamp order for first and last to be the earliest and latest
            ''' rows of the bucket.
            ''' </summary>
            Public Sub Add(ts As Long, value As Double?)
                Dim p As New ChartPoint With {.Ts = ts, .Value = value}

                ' First/last track walk-order regardless of validity, so a trailing invalid
                ' row correctly leaves the bucket with no terminal value.
                If mFirst Is Nothing Then
                    mFirst = p
                End If
                mLast = p

                ' Extremes only consider valid samples.
                If value.HasValue Then
                    ' The strict comparisons keep the earliest row when later rows equal the
                    ' current low or high.
                    If mLow Is Nothing OrElse value.Value < mLow.Value.Value Then mLow = p
                    If mHigh Is Nothing OrElse value.Value > mHigh.Value.Value Then mHigh = p
                Else
                    ' Only the first invalid row of the bucket is kept as its gap.
                    If mGap Is Nothing Then mGap = p
                End If
            End Sub

            ''' <summary>
            ''' Rows (t10, 5), (t20, 1), (t30, invalid), (t40, 9), (t50, 3) emit all five points,
            ''' with t20 as low, t40 as high and t30 as gap. A bucket with one valid row emits one
            ''' point, because Contains compares object references and the roles all share one
            ''' object.
            ''' </summary>
            Public Sub EmitTo(result As List(Of ChartPoint))
                ' An empty accumulator emits nothing, which makes the flush at the first row
                ' harmless, since currentBucket starts at -1.
                If mFirst Is Nothing Then Return
                Dim distinct As New List(Of ChartPoint)
                For Each r In {mFirst, mLow, mHigh, mGap, mLast}
                    If r IsNot Nothing AndAlso Not distinct.Contains(r) Then distinct.Add(r)
                Next
                distinct.Sort(Function(a, b) a.Ts.CompareTo(b.Ts))
                result.AddRange(distinct)
            End Sub

        End Class

        ''' <summary>
        ''' Splits [startTs, endTs] into bucket slots and returns up to five points per slot that
        ''' has data. A bucket count below 1 is treated as 1, and an empty or reversed range returns
        ''' nothing. outOfRange is ByRef and is only added to, so the caller must start it at 0.
        ''' </summary>
        Public Function GetChartSeries(dvRef As Integer, startTs As Long, endTs As Long, buckets As Integer, Optional validMin As Double? = Nothing, Optional validMax As Double? = Nothing, Optional ByRef outOfRange As Integer = 0) As List(Of ChartPoint)
            Dim result As New List(Of ChartPoint)
            If buckets < 1 Then
                buckets = 1
            End If
            If endTs <= startTs Then
                Return result
            End If
            ' Integer division: a range of 1000 with 4 buckets gives a width of 250, while a range
            ' of 7 with 10 buckets gives 0, which is raised to 1.
            Dim bucketWidth As Long = (endTs - startTs) \ buckets
            If bucketWidth < 1 Then
                bucketWidth = 1
            End If
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing
                Dim rdr As SQLiteDataReader = Nothing
                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return result
                End If

                Try
                    cmd = conn.CreateCommand
                    ' Fetch every in-range row in timestamp order and reduce each bucket
                    ' in memory to its representatives - see ChartBucketAccumulator.
                    cmd.CommandText = "SELECT [ts], [value], [flags] FROM [History]" _
                        & " WHERE [ref] = @ref AND [ts] >= @start AND [ts] <= @end" _
                        & " ORDER BY [ts] ASC"
                    cmd.Parameters.AddWithValue("@ref", dvRef)
                    cmd.Parameters.AddWithValue("@start", startTs)
                    cmd.Parameters.AddWithValue("@end", endTs)
                    rdr = cmd.ExecuteReader()
                    Dim acc As New ChartBucketAccumulator
                    Dim currentBucket As Long = -1
                    Do While rdr.Read()
                        Dim ts As Long = 0
                        ReadDB(ts, rdr, 0)
                        ' flags bit 1 (HistoryFlags.ValueInvalid) marks a missing sample;
                        ' treat it as a gap regardless of the value column.
                        Dim isInvalid As Boolean = Not rdr.IsDBNull(2) AndAlso (rdr.GetInt64(2) And HistoryFlags.ValueInvalid) <> 0
                        Dim v As Double? = Nothing
                        If Not isInvalid AndAlso Not rdr.IsDBNull(1) Then
                            v = rdr.GetDouble(1)
                        End If
                        ' A row that has no value and no invalid flag is skipped before bucketing,
                        ' so it never becomes the first or last point of a bucket.
                        If Not isInvalid AndAlso Not v.HasValue Then
                            ' No value, not flagged invalid - nothing to chart on this row.
                            Continue Do
                        End If
                        ' Invalid rows skip this check, so they are never counted in outOfRange
                        ' and are never dropped by the valid limits.
                        If v.HasValue Then
                            ' Values outside the valid range are counted and skipped.
                            If validMin.HasValue AndAlso v.Value < validMin.Value Then
                                ' A rejected row joins no bucket, so it cannot become a first,
                                ' last or extreme point.
                                outOfRange += 1
                                Continue Do
                            End If
                            If validMax.HasValue AndAlso v.Value > validMax.Value Then
                                outOfRange += 1
                                Continue Do
                            End If
                        End If
                        ' With startTs 0 and width 250, ts 249 falls in bucket 0 and ts 999 in
                        ' bucket 3. A row exactly at endTs 1000 gets index 4, one past the
                        ' requested count.
                        Dim b As Long = (ts - startTs) \ bucketWidth
                        ' Rows are ordered by ts, so the bucket index never decreases, and a
                        ' single accumulator is flushed whenever the index changes.
                        If b <> currentBucket Then
                            acc.EmitTo(result)
                            acc = New ChartBucketAccumulator
                            currentBucket = b
                        End If
                        acc.Add(ts, v)
                    Loop
                    ' Flushes the final bucket, which the loop never flushes by itself.
                    acc.EmitTo(result)
                    rdr.Close()
                Catch ex As Exception
                    WriteMon("Error", "History GetChartSeries Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                        rdr.Close()
                    End If
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return result
        End Function

        ''' <summary>
        ''' A run of identical str values from StartTs up to EndTs, where the next run begins.
        ''' </summary>
        Public Class StateSegment
            Public StartTs As Long
            Public EndTs As Long
            Public Label As String = ""
        End Class

        ' Returns the segments of consecutive same-label history samples for string-style
        ' state devices. `maxRows` caps the rows read; `truncated` is set when more were
        ' available.
        Public Function GetStateSegments(dvRef As Integer, startTs As Long, endTs As Long, maxRows As Integer, ByRef truncated As Boolean) As List(Of StateSegment)
            ' Rows with a NULL str are excluded by the query, so gaps in str do not split or end a
            ' run.
            Dim result As New List(Of StateSegment)
            truncated = False
            ' A maxRows below 1 is treated as 1, so at least one row is read and the query asks
            ' for at least two.
            If maxRows < 1 Then
                maxRows = 1
            End If
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing
                Dim rdr As SQLiteDataReader = Nothing
                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return result
                End If

                Try
                    ' Pull every sample whose `str` is non-null, ordered by ts, then
                    ' collapse adjacent repeats in memory.
                    cmd = conn.CreateCommand
                    cmd.CommandText = "SELECT [ts],[str] FROM [History]" _
                        & " WHERE [ref] = @ref AND [ts] >= @start AND [ts] <= @end" _
                        & " AND [str] IS NOT NULL" _
                        & " ORDER BY [ts] ASC" _
                        & " LIMIT @limit"
                    cmd.Parameters.AddWithValue("@ref", dvRef)
                    cmd.Parameters.AddWithValue("@start", startTs)
                    cmd.Parameters.AddWithValue("@end", endTs)
                    ' One extra row so we can detect truncation without a second query.
                    cmd.Parameters.AddWithValue("@limit", maxRows + 1)
                    rdr = cmd.ExecuteReader()
                    Dim raw As New List(Of StateSegment)
                    Do While rdr.Read()
                        Dim sg As New StateSegment
                        ReadDB(sg.StartTs, rdr, 0)
                        If Not rdr.IsDBNull(1) Then
                            sg.Label = rdr.GetString(1)
                        End If
                        raw.Add(sg)
                    Loop
                    rdr.Close()
                    ' The extra row only signals that more rows exist; it is dropped so that at
                    ' most maxRows rows form segments.
                    If raw.Count > maxRows Then
                        truncated = True
                        raw.RemoveAt(raw.Count - 1)
                    End If
                    ' Collapse adjacent same-label samples, keeping only the first sample
                    ' of each run.
                    For i As Integer = 0 To raw.Count - 1
                        ' Rows (10, "on"), (20, "on"), (30, "off") collapse to two segments, "on"
                        ' starting at 10 and "off" starting at 30.
                        Dim cur As StateSegment = raw(i)
                        If result.Count > 0 AndAlso result(result.Count - 1).Label = cur.Label Then
                            Continue For
                        End If
                        cur.EndTs = If(i < raw.Count - 1, raw(i + 1).StartTs, endTs)
                        result.Add(cur)
                    Next
                    ' Each segment ends where the next one starts; the last ends at the
                    ' end of the queried range.
                    For i As Integer = 0 To result.Count - 1
                        ' Continuing the example with endTs 100, "on" gets EndTs 30 and "off" gets
                        ' EndTs 100, even though its last sample was at 30.
                        result(i).EndTs = If(i < result.Count - 1, result(i + 1).StartTs, endTs)
                    Next
                Catch ex As Exception
                    WriteMon("Error", "History GetStateSegments Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then
                        rdr.Close()
                    End If
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
            Return result
        End Function

        ''' <summary>
        ''' A dvRef of 0 or below counts rows across all refs. Returns 0 on failure.
        ''' </summary>
        Public Function GetRecordCount(Optional dvRef As Integer = 0) As Long
            Dim Sql As String = "SELECT COUNT(*) FROM [History]"
            If dvRef > 0 Then
                Sql &= " WHERE [ref] = " & dvRef.ToString(P)
            End If
            Return ExecScalarLong(Sql, 0)
        End Function

        ''' <summary>
        ''' Returns 0 for an empty table or ref, the same value a stored timestamp of 0 would give.
        ''' </summary>
        Public Function GetOldestTimestamp(Optional dvRef As Integer = 0) As Long
            Dim Sql As String = "SELECT MIN([ts]) FROM [History]"
            If dvRef > 0 Then
                Sql &= " WHERE [ref] = " & dvRef.ToString(P)
            End If
            Return ExecScalarLong(Sql, 0)
        End Function

        ''' <summary>
        ''' A NULL result, such as MIN over no rows, and any failure both return defaultValue;
        ''' otherwise the scalar is converted to Long.
        ''' </summary>
        Private Function ExecScalarLong(sCmd As String, defaultValue As Long) As Long
            SyncLock SyncOBJ
                Dim conn As SQLiteConnection = Nothing
                Dim cmd As SQLiteCommand = Nothing

                conn = GetConnectionADODB(DBOpenMode.Read)
                If conn Is Nothing Then
                    Return defaultValue
                End If
                Try
                    cmd = conn.CreateCommand
                    cmd.CommandText = sCmd
                    Dim o As Object = cmd.ExecuteScalar()
                    If o Is Nothing OrElse TypeOf o Is DBNull Then
                        Return defaultValue
                    End If
                    Return Convert.ToInt64(o)
                Catch ex As Exception
                    WriteMon("Error", "History query error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return defaultValue
                Finally
                    If Not cmd Is Nothing Then
                        cmd.Dispose()
                    End If
                    conn.Close()
                    conn.Dispose()
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Only Read produces a read-only connection; every other value, Unknown included, opens
        ''' the file read-write.
        ''' </summary>
        Public Enum DBOpenMode
            Unknown
            Read
            ReadWrite
            Exclusive
        End Enum

        ''' <summary>
        ''' Bit flags stored in History.flags. ValueInvalid marks a sample with no usable value, and
        ''' GetChartSeries, GetRangeCounts and DeleteRecord test that bit.
        ''' </summary>
        <Flags()>
        Public Enum HistoryFlags As Integer
            None = 0
            ValueInvalid = 1
        End Enum

    End Class

#End Region

End Namespace
