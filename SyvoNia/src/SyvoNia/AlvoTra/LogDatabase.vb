' Stores application log entries in a single SQLite file and answers queries against it, including
' creation, bulk insert, filtered retrieval, purging, vacuuming and size and version checks. The
' file path is held in one field set by CreateLogDB or SetDB, and every public call opens its own
' connection through GetConnectionADODB, works, then closes and disposes the connection in a
' Finally block. All database work on an instance is serialized by taking SyncOBJ. Timestamps are
' written as fixed-width invariant text, so date filters and ordering can compare them as strings,
' with a separate fraction column breaking ties inside the same millisecond. Failures are reported
' through WriteMon and turned into sentinel returns (False, Nothing, -1 or an error message)
' instead of being rethrown.
Option Explicit On

Imports System.Data.SQLite
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SyvoNia.AlvoTra
    Friend Class LogDatabase

        ''' <summary>
        ''' Decides whether GetConnectionADODB writes its "Opening ... LOG database" message, so the
        ''' message appears on the first open of an existing file rather than on every call.
        ''' </summary>
        Dim bWroteDBName As Boolean = False
        Dim gDBFileNamePrev As String = ""

        ''' <summary>
        ''' Path of the log database that every connection is built from. It must be set by
        ''' CreateLogDB or SetDB before any other call. GetConnectionADODB passes it through FixPath
        ''' on each open.
        ''' </summary>
        Private mDBFileName As String = ""
        Private NameSet As Boolean = False
        ''' <summary>
        ''' Schema version written into the Control table when the file is created, and the value
        ''' GetDBVersion later reads back.
        ''' </summary>
        Public DBVER As Integer = 302
        ''' <summary>
        ''' Invariant culture used when numbers are turned into SQL text, so priorities, IDs and
        ''' error codes never pick up locale digit grouping or other symbols.
        ''' </summary>
        Private P As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ''' <summary>
        ''' Lock object shared by every method that touches the file. Holding it while a connection
        ''' is open means only one thread at a time opens, uses and closes a connection on this
        ''' instance.
        ''' </summary>
        Private SyncOBJ As Object = New Object

        ''' <summary>
        ''' One log row waiting to be written by AddLogRecords. Its fields map one to one onto the
        ''' Log table columns, except Log_Time_Fraction, which AddLogRecords derives from
        ''' Log_DateTime.
        ''' </summary>
        Public Class clsAddLog
            ''' <summary>
            ''' Set to the local time when the object is constructed, so a caller that never assigns
            ''' it still gets a creation timestamp.
            ''' </summary>
            Public Log_DateTime As Date = Now
            Public Log_Type As String = ""
            Public Log_Entry As String = ""
            Public Log_From As String = ""
            Public Log_Priority As Integer
            Public ErrorCode As Integer
            Public Log_ClassColor As String = ""
            Public Log_DevID As Integer
            Public Log_EventID As Integer
        End Class

        Public Class DSDAObjects
            Public DA1 As SQLiteDataAdapter
            Public DA2 As SQLiteDataAdapter
            Public DA3 As SQLiteDataAdapter
            Public DS As DataSet
        End Class

        ''' <summary>
        ''' Creates the Control and Log tables in the file named by dbname and records that file as
        ''' this instance's database. Returns "Log Database Created." on success, or the exception
        ''' message when a statement fails. If the tables already exist, the first CREATE TABLE
        ''' throws and its message is returned, so an existing file is never altered.
        ''' </summary>
        Public Function CreateLogDB(ByVal dbname As String) As String
            Dim LogMsg As String = "Log Database Created."
            Dim sQuery As String
            sQuery = ""
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            ' The normalized path is stored before the connection is opened because
            ' GetConnectionADODB reads mDBFileName, not the argument.
            dbname = FixPath(dbname)
            mDBFileName = dbname
            fDEBUG_DATABASE("Create Log DB: " & dbname)
            SyncLock SyncOBJ
                Try
                    ' A missing file is created by GetConnectionADODB. Any mode other than Read
                    ' opens the file read/write.
                    ADOcn = GetConnectionADODB(DBOpenMode.Exclusive)
                    If ADOcn Is Nothing Then
                        Return "Error creating/opening exclusive access to the log database."
                    End If
                    Try
                        ' The Control table holds a single row with ID 1. GetDBVersion selects
                        ' exactly that row to find the schema version.
                        sQuery = "CREATE TABLE [Control]("
                        sQuery &= "[ID] integer NOT NULL UNIQUE,"
                        sQuery &= "[Database_Version] integer NOT NULL UNIQUE"
                        sQuery &= ");"
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = sQuery
                        ADOcmd.ExecuteNonQuery()

                        ' Writes DBVER as the version of the new file. With the default of 302 the
                        ' row becomes (1, 302).
                        sQuery = "INSERT INTO [Control] ("
                        sQuery &= "[ID],[Database_Version]"
                        sQuery &= ") VALUES ("
                        sQuery &= "1, " & DBVER.ToString
                        sQuery &= ");"
                        ADOcmd.Dispose()
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = sQuery
                        ADOcmd.ExecuteNonQuery()

                        ' Log_DateTime is filled with "yyyy-MM-dd HH:mm:ss.fff" text by
                        ' AddLogRecords, and Log_Time_Fraction with the seven fractional-second
                        ' digits, which together give a stable order for entries written within
                        ' the same millisecond.
                        sQuery = "CREATE TABLE [Log] ("
                        sQuery &= "[Log_DateTime] datetime NOT NULL,"
                        sQuery &= "[Log_Time_Fraction] integer,"
                        sQuery &= "[Log_Type] text,"
                        sQuery &= "[Log_Entry] text,"
                        sQuery &= "[Log_From] text,"
                        sQuery &= "[Log_Priority] integer,"
                        sQuery &= "[ErrorCode] integer,"
                        sQuery &= "[Log_ClassColor] text,"
                        sQuery &= "[Log_DevID] integer,"
                        sQuery &= "[Log_EventID] integer,"
                        ' AUTOINCREMENT keeps IDs rising even after rows are deleted, so
                        ' GetLogLastID and ID-range filters in GetLogMatch never see a reused ID.
                        sQuery &= "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL"
                        sQuery &= ");"
                        ' The index statements are appended to the same command text as the CREATE
                        ' TABLE, and SQLiteCommand runs each statement in turn. The composite
                        ' index serves the date-plus-fraction ordering that GetLogMatch uses.
                        sQuery &= "CREATE INDEX [IX_TimeComplete] ON [Log] ([Log_DateTime], [Log_Time_Fraction]);"
                        sQuery &= "CREATE INDEX [IX_Log_DateTime] ON [Log] ([Log_DateTime]);"
                        sQuery &= "CREATE INDEX [IX_Log_Type] ON [Log] ([Log_Type]);"
                        sQuery &= "CREATE INDEX [IX_Log_From] ON [Log] ([Log_From]);"
                        sQuery &= "CREATE INDEX [IX_Log_Priority] ON [Log] ([Log_Priority]);"
                        sQuery &= "CREATE INDEX [IX_ErrorCode] ON [Log] ([ErrorCode]);"
                        sQuery &= "CREATE INDEX [IX_Log_ClassColor] ON [Log] ([Log_ClassColor]);"
                        sQuery &= "CREATE INDEX [IX_Log_DevID] ON [Log] ([Log_DevID]);"
                        sQuery &= "CREATE INDEX [IX_Log_EventID] ON [Log] ([Log_EventID]);"
                        ADOcmd.Dispose()
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = sQuery
                        ADOcmd.ExecuteNonQuery()
                        ' Returned from inside the Try so the Finally still closes and disposes
                        ' the connection before the caller gets the message.
                        Return LogMsg
                    Catch ex As SQLiteException
                        ' SQL errors are logged and their text is returned as the result string. A
                        ' caller tells success from failure by comparing the result against the
                        ' success message.
                        WriteMon("Database", "SQL Error creating LOG database on " & Erl.ToString & ", = " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return ex.Message
                    Catch ex As Exception
                        WriteMon("Database", "General Exception Error creating LOG database on " & Erl.ToString & ", = " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return ex.Message
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        Public Function GetSizeWithoutFreePages() As Long
            Dim LogSize As Long = 0
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetActualSize)", DEBUG_DATABASE, False, False, False, False, False)
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            Dim ADOdr As SQLiteDataReader = Nothing
            Dim pageCount As Long = 0
            Dim PageSize As Long = 0
            Dim FreeCount As Long = 0
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.Read)
                    If ADOcn Is Nothing Then
                        Return 0
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = "PRAGMA page_count"
                        ADOdr = ADOcmd.ExecuteReader
                        If (ADOdr.HasRows) Then
                            ADOdr.Read()
                            pageCount = ADOdr.GetInt64(0)
                            ADOdr.Close()
                        End If
                        ADOcmd.Dispose()
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = "PRAGMA freelist_count"
                        ADOdr = ADOcmd.ExecuteReader
                        If (ADOdr.HasRows) Then
                            ADOdr.Read()
                            FreeCount = ADOdr.GetInt64(0)
                            ADOdr.Close()
                        End If
                        ADOcmd.Dispose()
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = "PRAGMA page_size"
                        ADOdr = ADOcmd.ExecuteReader
                        If (ADOdr.HasRows) Then
                            ADOdr.Read()
                            PageSize = ADOdr.GetInt64(0)
                            ADOdr.Close()
                        End If

                        ' Example: 1000 pages with 200 free at 4096 bytes each gives (1000 - 200)
                        ' * 4096 = 3,276,800 bytes, whatever the file's size on disk.
                        LogSize = (pageCount - FreeCount) * PageSize
                    Catch ex As Exception
                        WriteMon("Error", "Log Database Get Size Without Free Pages Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
            ' Reached after the lock is released on both the success and the failure path.
            Return LogSize
        End Function

        ''' <summary>
        ''' Rebuilds the file with VACUUM so pages freed by DeleteLog are given back to the file
        ''' system. Returns True on success and False when the connection fails or VACUUM throws.
        ''' </summary>
        Public Function VacuumLogDB() As Boolean
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("VacuumLogDB)", DEBUG_DATABASE, False, False, False, False, False)
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If ADOcn Is Nothing Then
                        Return False
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        ' VACUUM needs write access, which is why ReadWrite mode is requested
                        ' above. It holds the lock for the whole rebuild, so other calls on this
                        ' instance wait until it ends.
                        ADOcmd.CommandText = "VACUUM"
                        ADOcmd.ExecuteNonQuery()
                        Return True
                    Catch ex As Exception
                        WriteMon("Error", "Log Database Vacuum Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return False
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Removes every row older than EarlierThan and returns True when the DELETE ran, even if
        ''' no rows matched.
        ''' </summary>
        Public Function DeleteLog(ByVal EarlierThan As Date) As Boolean
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("DeleteLog(Date=" & EarlierThan.ToString & ")", DEBUG_DATABASE, False, False, False, False, False)
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If ADOcn Is Nothing Then
                        Return False
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        ' The cutoff is rendered in the same fixed-width invariant format used
                        ' when rows are inserted, so the text comparison sorts chronologically.
                        ' Example: 2023-03-05 08:00:00.000 is written as "2023-03-05
                        ' 08:00:00.000", and a row stored as "2023-03-04 23:59:59.999" compares
                        ' lower and is deleted.
                        ADOcmd.CommandText = "DELETE from [Log] where [Log_DateTime] < '" & EarlierThan.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "'"
                        ADOcmd.ExecuteNonQuery()
                        Return True
                    Catch ex As Exception
                        WriteMon("Error", "Delete (Log/Date) Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return False
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Deletes rows older than EarlierThan whose priority lies in StartPri to EndPri, both ends
        ''' included.
        ''' </summary>
        Public Function DeleteLog(ByVal EarlierThan As Date, ByVal StartPri As Integer, ByVal EndPri As Integer) As Boolean
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("DeleteLog(Date=" & EarlierThan.ToString & ", StartPri=" & StartPri.ToString & ", EndPri=" & EndPri.ToString & ")", DEBUG_DATABASE, False, False, False, False, False)
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If ADOcn Is Nothing Then
                        Return False
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        ' Example: StartPri 2 and EndPri 4 remove priorities 2, 3 and 4. If
                        ' StartPri is greater than EndPri the condition matches no row and nothing
                        ' is deleted.
                        ADOcmd.CommandText = "DELETE from [Log] where [Log_DateTime] < '" & EarlierThan.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "' AND [Log_Priority] >= " & StartPri.ToString(P) & " AND [Log_Priority] <= " & EndPri.ToString(P)
                        ADOcmd.ExecuteNonQuery()
                        Return True
                    Catch ex As Exception
                        WriteMon("Error", "Delete (Log/Pri) Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return False
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Deletes rows older than EarlierThan whose Log_From equals the given source exactly.
        ''' </summary>
        Public Function DeleteLog(ByVal EarlierThan As Date, ByVal Log_From As String) As Boolean
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("DeleteLog(Date=" & EarlierThan.ToString & ", From=" & Log_From & ")", DEBUG_DATABASE, False, False, False, False, False)
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If ADOcn Is Nothing Then
                        Return False
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = "DELETE from [Log] where [Log_DateTime] < '" & EarlierThan.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "' AND [Log_From] = @from"
                        ' The source goes in as a bound parameter, and Nothing becomes an empty
                        ' string, which matches the rows AddLogRecords stored with an empty
                        ' source.
                        ADOcmd.Parameters.AddWithValue("@from", If(Log_From, ""))
                        ADOcmd.ExecuteNonQuery()
                        Return True
                    Catch ex As Exception
                        WriteMon("Error", "Delete (Log/Pri) Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return False
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Requested access for GetConnectionADODB. Only Read changes the connection (it becomes
        ''' read-only); every other value opens the file read/write.
        ''' </summary>
        Public Enum DBOpenMode
            Unknown
            Read
            ReadWrite
            Exclusive
        End Enum

        ''' <summary>
        ''' Opens and returns a connection to mDBFileName, or Nothing on failure. When the file
        ''' exists, failed opens are retried with waits. When it does not exist, its folder and an
        ''' empty SQLite file are created first. Each caller must close and dispose the returned
        ''' connection, and every caller in this class does so in its Finally block.
        ''' </summary>
        Private Function GetConnectionADODB(ByVal Mode As DBOpenMode) As SQLiteConnection
            Dim DBFile As String = ""
            Dim ReadOnly_Renamed As Boolean
            Dim RepairAttempt As Integer
            Dim JournalAttempt As Boolean
            Dim ADOcn As SQLiteConnection = Nothing
            ' Only Read maps to a read-only connection string; ReadWrite, Exclusive and Unknown
            ' all get a writable one.
            If Mode = DBOpenMode.Read Then
                ReadOnly_Renamed = True
            Else
                ReadOnly_Renamed = False
            End If
            ' The stored path is normalized again on every open, so a path given to SetDB without
            ' normalization is still handled.
            DBFile = FixPath(mDBFileName)
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetADOConnection: " & DBFile, DEBUG_DATABASE, False, False, False, False, False)
            Do
                Try
                    ' A fresh connection object is created on each pass of the loop, so a retry
                    ' after Continue Do never reuses one whose Open failed.
                    ADOcn = New SQLiteConnection
                    If FileExists(DBFile) Then

                        ' The opening message is written on the first open of an existing file,
                        ' and again only when the earlier name is set, non-empty and different
                        ' from the current one.
                        If bWroteDBName = False Or (Not gDBFileNamePrev = mDBFileName And Not gDBFileNamePrev = "") Then
                            WriteMon("Database", "Opening (Mode=" & IIf(ReadOnly_Renamed, "Read Only", "Read/Write") & ") up BravoBex LOG database " _
                                   & DBFile, "", 0, "BravoBex", 0, True, 0, 0)
                            bWroteDBName = True
                        End If

                        Try
                            ' The read-only flag is honoured only on this path for existing files.
                            ADOcn.ConnectionString = GetConnectString(DBFile, ReadOnly_Renamed)
                            ADOcn.Open()
                        Catch ex As Exception
                            ' Up to four retries, five seconds apart. The caller holds SyncOBJ, so
                            ' other calls on this instance wait up to 25 seconds.
                            If RepairAttempt < 4 Then
                                WriteMon("Warning", "Log Database failed to open, waiting then retrying..." & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                System.Threading.Thread.Sleep(5000)
                                RepairAttempt += 1
                                Continue Do
                            Else
                                ' After the retries one more open is tried after a further wait.
                                ' The rollback journal is kept so SQLite can roll back any
                                ' interrupted transaction recorded in it.
                                If JournalAttempt = False Then
                                    System.Threading.Thread.Sleep(5000)
                                    JournalAttempt = True
                                    Continue Do
                                Else
                                    WriteMon("Error", "Log Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                    Return Nothing
                                End If
                            End If
                        End Try
                        ' Returned open. Ownership passes to the caller, which closes and disposes
                        ' it.
                        Return ADOcn
                    Else
                        ' Creation path: the folder is created if needed, an empty file is made
                        ' and opened read/write even when Read was requested. The file then has no
                        ' tables until CreateLogDB runs on it.
                        Try
                            ' The connection string is built before the file exists, so a failure
                            ' to create the folder or the file lands in the Catch below with no
                            ' retry.
                            ADOcn.ConnectionString = GetConnectString(DBFile, False)
                            Dim path As String = System.IO.Path.GetDirectoryName(DBFile)
                            If Not System.IO.Directory.Exists(path) Then
                                System.IO.Directory.CreateDirectory(path)
                            End If

                            ' Creates a zero-length file, which SQLite accepts as an empty
                            ' database.
                            SQLiteConnection.CreateFile(DBFile)
                            ADOcn.Open()
                            Return ADOcn
                        Catch ex As Exception
                            WriteMon("Error", "Database failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                            Return Nothing
                        End Try
                    End If
                Catch ex As Exception
                    ' Errors outside the inner handlers, such as a failure to construct the
                    ' connection, end the loop at once without retrying.
                    WriteMon("Error", "GetConnection error " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                    Return Nothing
                End Try
            Loop
        End Function

        ''' <summary>
        ''' Builds the System.Data.SQLite connection string for a path. An empty or null path is
        ''' logged and yields an empty string, which makes the following Open fail and drives the
        ''' caller into its retry path.
        ''' </summary>
        Private Function GetConnectString(ByVal DBFile As String, ByVal bReadOnly As Boolean) As String
            ' Both debug output and the monitor log get the message, so the failure shows up even
            ' when database debugging is off.
            If String.IsNullOrEmpty(DBFile) Then
                WriteMon("Error", "LOG DB Connection string cannot be generated with a null file name.", "", 0, "BravoBex", 0, True, 0, 0)
                fDEBUG_DATABASE("LOG DB Connection string was called with a null database file name.")
                Return ""
            Else
                If bReadOnly Then
                    ' The two strings differ only in the read only flag. synchronous=Full makes
                    ' SQLite wait for each commit to reach disk before returning, and
                    ' useutf16encoding asks the provider for UTF-16 text.
                    Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=True"
                Else
                    Return "data source=" & FixPath(DBFile) & ";useutf16encoding=True;synchronous=Full;read only=False"
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns the stored path as given, which may differ from the normalized path used to open
        ''' the file when it was set through SetDB.
        ''' </summary>
        Public Function GetDB() As String
            Return mDBFileName
        End Function

        ''' <summary>
        ''' Returns the earliest (True) or latest (False) Log_DateTime in the table. If nothing can
        ''' be read, the result is Date.MinValue when asking for the earliest and Date.MaxValue when
        ''' asking for the latest.
        ''' </summary>
        Public Function GetLog_Date(ByVal MinTrueMaxFalse As Boolean) As Date
            ' The fallback is chosen before any database work so every early return and the Catch
            ' hand back the same sentinel.
            Dim DateReturn As Date = Nothing
            If MinTrueMaxFalse Then
                DateReturn = Date.MinValue
            Else
                DateReturn = Date.MaxValue
            End If
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            Dim ADOdr As SQLiteDataReader = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.Read)
                    If ADOcn Is Nothing Then
                        ' An unopenable file yields the sentinel, not an exception.
                        Return DateReturn
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        If MinTrueMaxFalse Then
                            ADOcmd.CommandText = "select min([Log_DateTime]) from [Log];"
                        Else
                            ADOcmd.CommandText = "select max([Log_DateTime]) from [Log];"
                        End If

                        ADOdr = ADOcmd.ExecuteReader()
                        If ADOdr.HasRows Then
                            While ADOdr.Read
                                Dim column As Integer
                                For column = 0 To ADOdr.FieldCount - 1
                                    ' The aggregate's column is named after its expression, for
                                    ' example "min([Log_DateTime])", so the match is on
                                    ' "log_datetime" being contained in the name, not on an exact
                                    ' name.
                                    If ADOdr.GetName(column).ToLower.Contains("log_datetime") Then
                                        DateReturn = CDate(ADOdr.Item(column))
                                    End If
                                Next
                            End While
                            ADOdr.Close()
                            Return DateReturn
                        End If
                        ADOdr.Close()
                        Return DateReturn
                    Catch ex As Exception
                        WriteMon("Error", "Failed to retrieve " & IIf(MinTrueMaxFalse, "minimum", "maximum") & " log date in the Log database: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return DateReturn
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Columns GetLog_Unique can list distinct values for.
        ''' </summary>
        Public Enum enumGetLogUnique
            Log_Type
            Error_Code
            Priority
            Log_From
        End Enum

        ''' <summary>
        ''' Returns the distinct values of one column as strings in ascending order. The result is
        ''' an empty array when the table has no rows and Nothing when the connection or the query
        ''' fails.
        ''' </summary>
        Public Function GetLog_Unique(ByVal GetWhat As enumGetLogUnique) As String()
            Dim LogList As New List(Of String)
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            Dim ADOdr As SQLiteDataReader = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.Read)
                    If ADOcn Is Nothing Then
                        ' Nothing here, unlike the empty array for an empty table, tells the
                        ' caller the database could not be reached.
                        Return Nothing
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        Select Case GetWhat
                            Case enumGetLogUnique.Error_Code
                                ADOcmd.CommandText = "SELECT DISTINCT [ErrorCode] FROM [Log] ORDER BY [ErrorCode] ASC"
                            Case enumGetLogUnique.Log_Type
                                ADOcmd.CommandText = "SELECT DISTINCT [Log_Type] FROM [Log] ORDER BY [Log_Type] ASC"
                            Case enumGetLogUnique.Priority
                                ADOcmd.CommandText = "SELECT DISTINCT [Log_Priority] FROM [Log] ORDER BY [Log_Priority] ASC"
                            Case enumGetLogUnique.Log_From
                                ADOcmd.CommandText = "SELECT DISTINCT [Log_From] FROM [Log] ORDER BY [Log_From] ASC"
                        End Select

                        ADOdr = ADOcmd.ExecuteReader()
                        ' Numeric columns are sorted by value by SQLite before being turned into
                        ' text, so priorities come back as "1", "2", "10" and not in text order.
                        If ADOdr.HasRows Then
                            While ADOdr.Read
                                Dim column As Integer
                                For column = 0 To ADOdr.FieldCount - 1
                                    ' ToString turns a NULL column value into an empty string, so
                                    ' NULLs appear as "" in the result.
                                    LogList.Add(ADOdr.Item(column).ToString)
                                Next
                            End While
                            ADOdr.Close()
                            Return LogList.ToArray
                        End If
                        ADOdr.Close()
                        Return LogList.ToArray
                    Catch ex As Exception
                        WriteMon("Error", "Failed to retrieve highest ID in the Log database: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return Nothing
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns the highest row ID in the Log table, or -1 when the table is empty or the query
        ''' fails.
        ''' </summary>
        Public Function GetLogLastID() As Integer
            ' -1 lies outside the AUTOINCREMENT range, which starts at 1, so it never collides
            ' with a real ID.
            Dim LogID As Integer = -1

            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            Dim ADOdr As SQLiteDataReader = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.Read)
                    If ADOcn Is Nothing Then
                        Return LogID
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = "SELECT MAX([ID]) AS MaxID FROM [Log]"
                        ADOdr = ADOcmd.ExecuteReader()
                        If ADOdr.HasRows Then
                            While ADOdr.Read
                                Dim column As Integer
                                For column = 0 To ADOdr.FieldCount - 1
                                    ' The column is found through the MaxID alias given in the
                                    ' query.
                                    If ADOdr.GetName(column).ToLower = "maxid" Then
                                        ' On an empty table MAX returns NULL, which is not
                                        ' numeric, so the result stays -1.
                                        If IsNumeric(ADOdr.Item(column)) Then
                                            LogID = Convert.ToInt32(ADOdr.Item(column))
                                        Else
                                            LogID = -1
                                        End If
                                    End If
                                Next
                            End While
                            ADOdr.Close()
                            Return LogID
                        End If
                        ' Close on the reader before returning so the Finally can close the
                        ' connection without an open reader.
                        ADOdr.Close()
                        'We seem to get here if there are no records in the DB
                        Return LogID
                    Catch ex As Exception
                        WriteMon("Error", "Failed to retrieve highest ID in the Log database: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return -1
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Reads the schema version from the Control row with ID 1. InvalidDatabase stays True
        ''' unless a Database_Version column is found, which tells a file without the Control table
        ''' apart from one with an unreadable version. The return is -1 whenever no usable version
        ''' is found.
        ''' </summary>
        Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Short
            Dim DBVersion As Short = -1
            ' Set before anything can fail, so every early return and the Catch report the
            ' database as invalid unless the column was actually seen.
            InvalidDatabase = True
            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            Dim ADOdr As SQLiteDataReader = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.Read)
                    If ADOcn Is Nothing Then
                        Return DBVersion
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        ADOcmd.CommandText = "select * from Control WHERE ID = 1"
                        ADOdr = ADOcmd.ExecuteReader()
                        If ADOdr.HasRows Then
                            While ADOdr.Read
                                Dim column As Integer
                                For column = 0 To ADOdr.FieldCount - 1
                                    ' Finding the column is enough to mark the database valid,
                                    ' even if its value then turns out unusable.
                                    If ADOdr.GetName(column).ToLower = "database_version" Then
                                        InvalidDatabase = False
                                        If IsNumeric(ADOdr.Item(column)) Then
                                            ' A stored 0 or a non-numeric value becomes -1, so
                                            ' callers only need to test for -1. A value outside
                                            ' the Short range throws in CShort and reaches the
                                            ' Catch, which also returns -1.
                                            DBVersion = CShort(ADOdr.Item(column))
                                            If DBVersion = 0 Then
                                                DBVersion = -1
                                            End If
                                        Else
                                            DBVersion = -1
                                        End If
                                    End If
                                Next
                            End While
                            ADOdr.Close()
                            Return DBVersion
                        End If
                        ADOdr.Close()
                        'We seem to get here if there are no records in the DB
                        Return DBVersion
                    Catch ex As Exception
                        ' A missing Control table raises here, and the ByRef flag is left True.
                        Return -1
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Rewrites text so that characters with codes below 32, and three further character codes
        ''' tested below, appear as hex inside braces, then passes the result through StripHTML.
        ''' Nothing becomes an empty string, and whitespace-only text is returned unchanged without
        ''' that pass.
        ''' </summary>
        Private Function CheckEntryText(ByVal sIN As String) As String
            Dim UseText As String
            ' Whitespace-only input skips both the encoding and StripHTML.
            If sIN Is Nothing Then
                Return ""
            ElseIf String.IsNullOrEmpty(sIN.Trim) Then
                Return sIN
            End If
            Dim SRWType As Boolean = False
            Dim DidTrunc As Boolean = False
            Try
                Dim sOut As New StringBuilder
                Dim Converting As Boolean = False
                Dim sBegin As String = ""
                For i As Integer = 0 To (sIN.Length - 1)
                    UseText = sIN.Substring(i, 1)
                    SRWType = False
                    Dim Test As Integer = Asc(UseText)
                    ' The test runs on one character at a time. Example: a tab (code 9) becomes
                    ' "{0x9}".
                    If Test < 32 Or Test = 60 Or Test = 62 Or Test = 59 Then
                        SRWType = True
                        ' Consecutive special characters share one brace group. Their hex digits
                        ' are simply concatenated, so CR followed by LF (13 and 10) becomes
                        ' "{0xDA}".
                        If Converting Then
                            UseText = Hex(Test)
                        Else
                            UseText = "{0x" & Hex(Test)
                            Converting = True
                        End If
                    End If
                    ' The first ordinary character after a run closes the brace group before it is
                    ' appended.
                    If SRWType = False And Converting Then
                        Converting = False
                        sOut.Append("}")
                    End If
                    sOut.Append(UseText)
                Next

                ' Closes a group still open at the end of the string, so output is always
                ' balanced, for example "abc" plus a tab gives "abc{0x9}".
                If Converting Then
                    sOut.Append("}")
                End If
                If DidTrunc Then
                    sBegin = "[Log Entry Truncated to 2000]"
                End If
                Dim X As String = sBegin & sOut.ToString
                ' Any prefix is joined before HTML stripping, so the stripper sees the full final
                ' text.
                Return StripHTML(X, True)
            Catch ex As Exception
                ' If the encoding loop throws, the original text is still stripped, so the method
                ' always returns some cleaned text.
                Return StripHTML(sIN, True)
            End Try
        End Function

        ''' <summary>
        ''' Writes all entries in one transaction and returns True only when the commit succeeds.
        ''' The list is passed ByRef and its entries are changed in place: null text fields become
        ''' empty strings, and the type and entry text are run through StripHTMLScript before
        ''' binding. Nothing entries are skipped.
        ''' </summary>
        Friend Function AddLogRecords(ByRef colLogEntries As List(Of clsAddLog)) As Boolean
            Dim o As clsAddLog = Nothing
            ' A missing or empty list counts as success and never opens the file.
            If colLogEntries Is Nothing Then Return True
            If colLogEntries.Count = 0 Then Return True

            ' Guards against a lost lock object, so the SyncLock below always has an object to
            ' lock.
            If SyncOBJ Is Nothing Then
                SyncOBJ = New Object
            End If

            Dim ADOcmd As SQLiteCommand = Nothing
            Dim ADOcn As SQLiteConnection = Nothing
            SyncLock SyncOBJ
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If ADOcn Is Nothing Then
                        Return False
                    End If
                    Dim sSQL As String = ""
                    ' Locking the same object again on the same thread does not block, because
                    ' Monitor locks are reentrant. The inner block runs under the lock already
                    ' held.
                    SyncLock SyncOBJ
                        Dim myTrans As SQLiteTransaction = Nothing
                        Try
                            ADOcmd = ADOcn.CreateCommand

                            ' One transaction covers the whole list. If any insert throws, Commit
                            ' is never reached and disposing the transaction in the Finally rolls
                            ' it back, so none of the entries are stored.
                            myTrans = ADOcn.BeginTransaction()

                            'These are excessive, but useful for searching in HSCF when driver programmers call this function.
                            Dim sb As New System.Text.StringBuilder
                            For Each o In colLogEntries
                                ' Null slots in the list are tolerated and skipped without
                                ' affecting the others.
                                If o Is Nothing Then Continue For
                                sb.Length = 0

                                ' The one command is reused for every entry, so the previous
                                ' entry's parameters must be cleared before the new ones are
                                ' added.
                                ADOcmd.Parameters.Clear()
                                sb.Append("INSERT INTO [Log] (")
                                sb.Append("[Log_DateTime],")
                                sb.Append("[Log_Time_Fraction],")
                                sb.Append("[Log_Type],")
                                sb.Append("[Log_Entry],")
                                sb.Append("[Log_From],")
                                sb.Append("[Log_Priority],")
                                sb.Append("[ErrorCode],")
                                sb.Append("[Log_ClassColor],")
                                sb.Append("[Log_DevID],")
                                sb.Append("[Log_EventID]")
                                sb.Append(") VALUES (")
                                sb.Append("@dt, @dtf, @type, @entry, @from, @priority, @ec, @lcc, @devid, @eventid)")

                                ' Null text is turned into empty strings so that no column gets
                                ' NULL, which DeleteLog's source filter and GetDistinct expect.
                                If StringIsNullOrEmpty(o.Log_Type) Then
                                    o.Log_Type = ""
                                End If
                                If StringIsNullOrEmpty(o.Log_Entry) Then
                                    o.Log_Entry = ""
                                End If
                                If StringIsNullOrEmpty(o.Log_From) Then
                                    o.Log_From = ""
                                End If
                                If StringIsNullOrEmpty(o.Log_ClassColor) Then
                                    o.Log_ClassColor = ""
                                End If

                                ' A failure while stripping leaves the field as it was, and the
                                ' entry is still written rather than failing the batch.
                                Try
                                    o.Log_Type = StripHTMLScript(o.Log_Type, False)
                                Catch ex2 As Exception
                                End Try

                                Try
                                    o.Log_Entry = StripHTMLScript(o.Log_Entry, False)
                                Catch ex2 As Exception
                                End Try

                                ' Stored as fixed-width invariant text so date filters elsewhere
                                ' can compare it as a string.
                                ADOcmd.Parameters.AddWithValue("@dt", o.Log_DateTime.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture))
                                ' Seven fractional-second digits of the same timestamp. For
                                ' 08:15:30.1234567 the text is "2023-03-05 08:15:30.123" and the
                                ' fraction "1234567", which orders two entries within the same
                                ' millisecond.
                                ADOcmd.Parameters.AddWithValue("@dtf", Format(o.Log_DateTime, "%fffffff"))
                                ADOcmd.Parameters.AddWithValue("@type", o.Log_Type)
                                ADOcmd.Parameters.AddWithValue("@entry", o.Log_Entry)
                                ADOcmd.Parameters.AddWithValue("@from", o.Log_From)
                                ' Priority and error code are bound as invariant-culture text. The
                                ' integer columns give them integer affinity, so SQLite stores
                                ' them as numbers.
                                ADOcmd.Parameters.AddWithValue("@priority", o.Log_Priority.ToString(P))
                                ADOcmd.Parameters.AddWithValue("@ec", o.ErrorCode.ToString(P))
                                ADOcmd.Parameters.AddWithValue("@lcc", o.Log_ClassColor)
                                ' Device and event IDs are bound directly as integers.
                                ADOcmd.Parameters.AddWithValue("@devid", o.Log_DevID)
                                ADOcmd.Parameters.AddWithValue("@eventid", o.Log_EventID)
                                ADOcmd.CommandText = sb.ToString
                                ADOcmd.ExecuteNonQuery()
                            Next
                            ' Reached only after every entry has been inserted.
                            myTrans.Commit()
                            Return True
                        Catch ex As SQLiteException
                            ' Database errors are logged with the SQLite error code and reported
                            ' as False, and the rollback happens in the Finally.
                            WriteMon("Error", "SQL Exception adding record(s) to the LOG database(" & Erl.ToString & "): " & ex.Message & ", Code=" & ex.ErrorCode.ToString & " SQL=" & sSQL, "", 0, "BravoBex", 0, True, 0, 0)
                            Return False
                        Catch ex As Exception
                            WriteMon("Error", "Exception adding record(s) to the LOG database(" & Erl.ToString & "): " & ex.Message & " SQL=" & sSQL, "", 0, "BravoBex", 0, True, 0, 0)
                            Return False
                        Finally
                            ' Disposing an uncommitted transaction rolls it back. After a
                            ' successful commit it only frees the object.
                            If myTrans IsNot Nothing Then myTrans.Dispose()
                            ADOcmd.Dispose()
                            ADOcn.Close() : ADOcn.Dispose()
                        End Try
                    End SyncLock
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Builds one SELECT from the optional filters and runs it through GetLogUtil, returning a
        ''' DataSet with a "Log" table, or Nothing on failure. Each filter is added only when its
        ''' argument differs from its default, and the clauses are joined with AND. CountOnly
        ''' returns a single "Total" column instead of the rows. Reverse makes StartID the upper
        ''' bound, EndID the lower bound and sorts newest first.
        ''' </summary>
        Public Function GetLogMatch(Optional ByVal StartID As Integer = -1, Optional ByVal EndID As Integer = -1, _
                                    Optional ByVal StartDate As Date = #1/1/1900#, Optional ByVal EndDate As Date = #12/31/2999#, _
                                    Optional ByVal Log_Type As String = "", Optional ByVal Log_From As String = "", _
                                    Optional ByVal Log_Pri_Start As Integer = -1, Optional ByVal Log_Pri_End As Integer = -1, _
                                    Optional ByVal Log_Pri_Show_Zero As Boolean = True, Optional ByVal ErrorCode As Integer = -1, _
                                    Optional ByVal Log_ClassColor As String = "", Optional ByVal Entry_Text As String = "", Optional ByVal Entry_Text_Regex As Boolean = False, _
                                    Optional ByVal NumEntries As Integer = -1, Optional ByVal CountOnly As Boolean = False, _
                                    Optional ByVal Reverse As Boolean = False) As DataSet
            Dim sSQL As String = ""
            Dim sBaseSQL As String = ""
            Dim sWhereSQL As String = ""
            ' COUNT(ID) counts the rows matching the same filters, so callers can size a page
            ' before fetching it.
            If CountOnly Then
                sBaseSQL = "SELECT COUNT(ID) AS Total from [Log]"
            Else
                sBaseSQL = "SELECT * from [Log]"
            End If

            'Optional Parms
            If StartID > -1 Then
                ' With Reverse the walk goes downward from StartID. For example StartID 500, EndID
                ' 400 and Reverse give "[ID] <= 500 AND [ID] >= 400".
                If Reverse Then
                    sWhereSQL = " WHERE [ID] <= " & StartID.ToString(P)
                Else
                    sWhereSQL = " WHERE [ID] >= " & StartID.ToString(P)
                End If
            End If
            ' Without Reverse, EndID is used only when it is not below StartID. StartID 100 with
            ' EndID 50 keeps only "[ID] >= 100".
            If (EndID > -1 And (EndID >= StartID Or Reverse)) Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                If Reverse Then
                    sWhereSQL &= "[ID] >= " & EndID.ToString(P)
                Else
                    sWhereSQL &= "[ID] <= " & EndID.ToString(P)
                End If
            End If
            ' The 1900 and 2999 defaults mean no bound. Any other date becomes an inclusive text
            ' comparison in the stored timestamp format.
            If StartDate <> #1/1/1900# Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[Log_DateTime] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If EndDate <> #12/31/2999# Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[Log_DateTime] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            ' Type, source and class colour are exact, case-sensitive text matches. The values are
            ' passed through DBText before being placed between single quotes.
            If Not StringIsNullOrEmpty(Log_Type) Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[Log_Type] = '" & DBText(Log_Type) & "'"
            End If
            If Not StringIsNullOrEmpty(Log_From) Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[Log_From] = '" & DBText(Log_From) & "'"
            End If

            If Not StringIsNullOrEmpty(Log_ClassColor) Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[Log_ClassColor] = '" & DBText(Log_ClassColor) & "'"
            End If

            ' Opens a parenthesised group when any priority bound is given and zero-priority rows
            ' are wanted too. The group is closed by the check further down.
            If Not (Log_Pri_Start < 0 And Log_Pri_End < 0) Then
                If Log_Pri_Show_Zero Then
                    If StringIsNullOrEmpty(sWhereSQL) Then
                        sWhereSQL = " WHERE "
                    Else
                        sWhereSQL &= " AND "
                    End If
                    sWhereSQL &= "([Log_Priority] = 0"
                End If
            End If
            ' Example with Show_Zero True, start 3 and end 5: the group becomes "([Log_Priority] =
            ' 0 OR [Log_Priority] >= 3 AND [Log_Priority] <= 5)". AND binds tighter than OR, so it
            ' reads as zero or in 3 to 5.
            If Log_Pri_Start > -1 Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                ElseIf Log_Pri_Show_Zero Then
                    sWhereSQL &= " OR "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[Log_Priority] >= " & Log_Pri_Start.ToString(P)
            End If
            ' The upper bound applies only when it is not below the lower bound. With start 5 and
            ' end 3 only ">= 5" is kept.
            If Log_Pri_End > -1 And Log_Pri_End >= Log_Pri_Start Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[Log_Priority] <= " & Log_Pri_End.ToString(P)
            End If
            ' Closes the group under the same condition that opened it, so the parentheses always
            ' match.
            If Not (Log_Pri_Start < 0 And Log_Pri_End < 0) And Log_Pri_Show_Zero Then
                sWhereSQL &= ")"
            End If

            ' A positive code selects that exact code. 0 selects every row whose code is greater
            ' than 0, and negative values add no error filter.
            If ErrorCode > 0 Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[ErrorCode] = " & ErrorCode.ToString(P)
            ElseIf ErrorCode = 0 Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[ErrorCode] > 0"
            End If

            ' The text filter is a regular expression through the REGEXP function registered by
            ' MyRegEx, or else a LIKE pattern.
            If Not StringIsNullOrEmpty(Entry_Text) Then
                If StringIsNullOrEmpty(sWhereSQL) Then
                    sWhereSQL = " WHERE "
                Else
                    sWhereSQL &= " AND "
                End If
                If Entry_Text_Regex Then
                    sWhereSQL &= "[Log_Entry] REGEXP '" & DBText(Entry_Text) & "'"
                Else
                    ' A double quote in the text asks for a literal LIKE with no added wildcards.
                    ' Text without a percent sign is wrapped as a contains search. Example: abc
                    ' becomes "%abc%", a quoted "abc" becomes abc, and a%c is used as typed.
                    Dim sLikeText As String = Entry_Text
                    If sLikeText.Contains("""") Then
                        sLikeText = sLikeText.Replace("""", "")
                    ElseIf Not sLikeText.Contains("%") Then
                        sLikeText = "%" & sLikeText & "%"
                    End If
                    sWhereSQL &= "[Log_Entry] LIKE '" & DBText(sLikeText) & "'"
                End If
            End If

            ' Rows are ordered by timestamp text then by the fraction column, so entries from the
            ' same millisecond stay in write order.
            If Reverse Then
                sSQL = sBaseSQL & sWhereSQL & " order by [Log_DateTime] DESC,[Log_Time_Fraction] DESC"
            Else
                sSQL = sBaseSQL & sWhereSQL & " order by [Log_DateTime],[Log_Time_Fraction]"
            End If
            ' Zero or negative NumEntries means no limit.
            If NumEntries > 0 Then
                sSQL &= " LIMIT " & NumEntries.ToString
            End If

            Try
                ' GetLogUtil handles its own failures and returns Nothing, so this Catch only sees
                ' errors raised outside it.
                Return GetLogUtil(sSQL)
            Catch ex As Exception
                WriteMon("Error", "Exception retrieving log entries using statement: //" & sSQL & "//, Exception=" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Pages through a filtered, date-ordered result. The filtered rows are copied into a
        ''' temporary table and StartID to EndID are then taken as row positions in that copy, not
        ''' as Log IDs. The ID arguments therefore have to describe a real range, since the default
        ''' -1 to -1 selects no rows. CountOnly skips the copy and returns the count from
        ''' GetLogUtil.
        ''' </summary>
        Public Function GetLogMatch2(Optional ByVal StartID As Integer = -1, Optional ByVal EndID As Integer = -1, _
                                    Optional ByVal StartDate As Date = #1/1/1900#, Optional ByVal EndDate As Date = #12/31/2999#, _
                                    Optional ByVal Log_Type As String = "", Optional ByVal Log_From As String = "", _
                                    Optional ByVal Log_Pri_Start As Integer = -1, Optional ByVal Log_Pri_End As Integer = -1, _
                                    Optional ByVal Log_Pri_Show_Zero As Boolean = True, Optional ByVal ErrorCode As Integer = -1, _
                                    Optional ByVal Log_ClassColor As String = "", Optional ByVal Entry_Text As String = "", Optional ByVal Entry_Text_Regex As Boolean = False, _
                                    Optional ByVal NumEntries As Integer = -1, Optional ByVal CountOnly As Boolean = False) As DataSet
            Dim sSQL As String = ""
            Dim sBaseSQL As String = ""
            Dim sWhereSQL As String = ""
            If CountOnly Then
                sBaseSQL = "SELECT COUNT(ID) AS Total from [Log]"
            Else
                sBaseSQL = "SELECT * from [Log]"
            End If

            'Optional Parms

            If StartDate <> #1/1/1900# Then
                ' Every clause is written with a leading " AND ", and the first one is turned into
                ' WHERE further down, so clauses can be added in any order.
                sWhereSQL &= " AND [Log_DateTime] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If EndDate <> #12/31/2999# Then
                sWhereSQL &= " AND [Log_DateTime] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            If Not StringIsNullOrEmpty(Log_Type) Then
                sWhereSQL &= " AND [Log_Type] = '" & DBText(Log_Type) & "'"
            End If
            If Not StringIsNullOrEmpty(Log_From) Then
                sWhereSQL &= " AND [Log_From] = '" & DBText(Log_From) & "'"
            End If

            If Not StringIsNullOrEmpty(Log_ClassColor) Then
                sWhereSQL &= " AND [Log_ClassColor] = '" & DBText(Log_ClassColor) & "'"
            End If

            If Not (Log_Pri_Start < 0 And Log_Pri_End < 0) Then
                If Log_Pri_Show_Zero Then
                    ' Priority grouping works as in GetLogMatch. With Show_Zero True, start 3 and
                    ' end 5 it produces "([Log_Priority] = 0  OR [Log_Priority] >= 3 AND
                    ' [Log_Priority] <= 5)".
                    sWhereSQL &= " AND ([Log_Priority] = 0"
                End If
            End If
            ' When zero priorities are kept, the lower bound joins the zero test with OR inside
            ' the group. Otherwise it is one more AND clause.
            If Log_Pri_Start > -1 Then
                If Log_Pri_Show_Zero Then
                    sWhereSQL &= "  OR "
                Else
                    sWhereSQL &= " AND "
                End If
                sWhereSQL &= "[Log_Priority] >= " & Log_Pri_Start.ToString(P)
            End If
            If Log_Pri_End > -1 And Log_Pri_End >= Log_Pri_Start Then
                sWhereSQL &= " AND [Log_Priority] <= " & Log_Pri_End.ToString(P)
            End If
            If Not (Log_Pri_Start < 0 And Log_Pri_End < 0) And Log_Pri_Show_Zero Then
                sWhereSQL &= ")"
            End If

            If ErrorCode > 0 Then
                sWhereSQL &= " AND [ErrorCode] = " & ErrorCode.ToString(P)
            ElseIf ErrorCode = 0 Then
                sWhereSQL &= " AND [ErrorCode] > 0"
            End If

            If Not StringIsNullOrEmpty(Entry_Text) Then
                If Entry_Text_Regex Then
                    sWhereSQL &= " AND [Log_Entry] REGEXP '" & DBText(Entry_Text) & "'"
                Else
                    Dim sLikeText As String = Entry_Text
                    If sLikeText.Contains("""") Then
                        sLikeText = sLikeText.Replace("""", "")
                    ElseIf Not sLikeText.Contains("%") Then
                        sLikeText = "%" & sLikeText & "%"
                    End If
                    sWhereSQL &= " AND [Log_Entry] LIKE '" & DBText(sLikeText) & "'"
                End If
            End If

            ' Drops the first four characters, " AND", of the first clause and puts " WHERE " in
            ' front. Example: " AND [Log_Type] = 'X'" becomes " WHERE  [Log_Type] = 'X'".
            If Not StringIsNullOrEmpty(sWhereSQL) Then
                sWhereSQL = " WHERE " & sWhereSQL.Substring(4, sWhereSQL.Length - 4)
            End If

            ' No Reverse option here, so rows are always oldest first and row positions in the
            ' temporary copy follow that order.
            sSQL = sBaseSQL & sWhereSQL & " order by [Log_DateTime],[Log_Time_Fraction]"
            If NumEntries > 0 Then
                sSQL &= " LIMIT " & NumEntries.ToString
            End If

            SyncLock SyncOBJ
                Try
                    Dim ADOcn As SQLiteConnection = Nothing
                    Dim ADOcmd As SQLiteCommand = Nothing
                    ' Opened read/write because the temporary table is created on this connection.
                    ADOcn = GetConnectionADODB(DBOpenMode.ReadWrite)
                    If ADOcn Is Nothing Then
                        Return Nothing
                    End If
                    Try
                        Dim ds As DataSet

                        ' The paging path holds this connection while it fills the DataSet. The
                        ' count path instead calls GetLogUtil, which opens a second connection
                        ' under the lock already held by this thread.
                        If CountOnly = False Then
                            ADOcmd = ADOcn.CreateCommand
                            ' CREATE TABLE AS copies the ordered query result, numbering the rows
                            ' from 1 as they are inserted, which is what the ROWID range below
                            ' relies on.
                            ADOcmd.CommandText = "CREATE TEMP TABLE FILTEREDLOG AS " & sSQL
                            ADOcmd.ExecuteNonQuery()
                            ' BETWEEN includes both ends. StartID 1 and EndID 50 return the first
                            ' fifty filtered rows, and 51 to 100 the next page.
                            sSQL = "SELECT * FROM FILTEREDLOG WHERE ROWID BETWEEN " & StartID & " AND " & EndID
                            ' The temp table is visible only on this connection, so it is read
                            ' through ADOcn.
                            Dim ADOda As New SQLiteDataAdapter(sSQL, ADOcn)
                            ds = New DataSet
                            ADOda.MissingSchemaAction = MissingSchemaAction.AddWithKey
                            ADOda.Fill(ds, "Log")
                            ADOda.Dispose()
                            ' Drops the copy before the connection closes, so the name is free if
                            ' the same connection is used again.
                            ADOcmd.CommandText = "DROP TABLE IF EXISTS FILTEREDLOG"
                            ADOcmd.ExecuteNonQuery()
                        Else
                            ' No temporary table is needed to count, so the statement runs
                            ' directly.
                            ds = GetLogUtil(sSQL)
                        End If

                        Return ds
                    Catch ex As Exception
                        WriteMon("Error", "Exception retrieving log entries using statement: //" & sSQL & "//, Exception=" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return Nothing
                    Finally
                        If ADOcmd IsNot Nothing Then ADOcmd.Dispose()
                        ADOcn.Close()
                        ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs one SELECT and returns its rows in a DataSet table named "Log", or Nothing when the
        ''' text is empty, the file cannot be opened or the fill fails. Both GetLogMatch methods
        ''' hand their built statements to it.
        ''' </summary>
        Private Function GetLogUtil(ByVal sq1 As String) As DataSet
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetLog", DEBUG_DATABASE, False, False, False, False, False)
            ' Empty SQL is refused before the lock and the connection are taken.
            If StringIsNullOrEmpty(sq1) Then Return Nothing

            Dim ADOcn As SQLiteConnection = Nothing
            SyncLock SyncOBJ
                Try
                    ' Only reads are needed, so the connection is opened read-only.
                    ADOcn = GetConnectionADODB(DBOpenMode.Read)
                    If ADOcn Is Nothing Then
                        Return Nothing
                    End If
                    Dim ADOcmd As New SQLiteDataAdapter(sq1, ADOcn)
                    Try
                        Dim ds As New DataSet
                        ' AddWithKey brings in primary-key information, so the filled table
                        ' carries ID as its key.
                        ADOcmd.MissingSchemaAction = MissingSchemaAction.AddWithKey
                        ADOcmd.Fill(ds, "Log")
                        Return ds
                    Catch ex As Exception
                        WriteMon("Error", "GetLog Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return Nothing
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns every log row in a DataSet table named "Log", ordered by timestamp, or Nothing
        ''' on failure. The whole table is loaded into memory.
        ''' </summary>
        Public Function GetLog() As DataSet
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetLog", DEBUG_DATABASE, False, False, False, False, False)
            SyncLock SyncOBJ
                Dim ADOcn As SQLiteConnection = Nothing
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.Read)
                    If ADOcn Is Nothing Then
                        Return Nothing
                    End If
                    Dim ds As New DataSet
                    Dim sSQL As String = ""
                    ' Sorted by timestamp only, without the fraction column that GetLogMatch also
                    ' sorts by.
                    sSQL = "SELECT * from Log order by Log_DateTime"
                    Dim ADOcmd As New SQLiteDataAdapter(sSQL, ADOcn)
                    Try
                        ADOcmd.MissingSchemaAction = MissingSchemaAction.AddWithKey
                        ADOcmd.Fill(ds, "Log")
                        Return ds
                    Catch ex As Exception
                        WriteMon("Error", "GetLog Error: " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                        Return Nothing
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Columns that FieldName can name. Log_DevID and Log_EventID have no member here.
        ''' </summary>
        Public Enum eFieldName
            Log_DateTime
            Log_Time_Fraction
            Log_Type
            Log_Entry
            Log_From
            Log_Priority
            Log_ClassColor
            ErrorCode
            ID
        End Enum

        ''' <summary>
        ''' Maps an eFieldName value to its column name in the Log table, for building SQL from an
        ''' enum instead of a literal.
        ''' </summary>
        Friend Function FieldName(ByVal Field As eFieldName) As String
            Select Case Field
                Case eFieldName.Log_DateTime
                    FieldName = "Log_DateTime"
                Case eFieldName.Log_Time_Fraction
                    FieldName = "Log_Time_Fraction"
                Case eFieldName.Log_Type
                    FieldName = "Log_Type"
                Case eFieldName.Log_Entry
                    FieldName = "Log_Entry"
                Case eFieldName.Log_From
                    FieldName = "Log_From"
                Case eFieldName.Log_Priority
                    FieldName = "Log_Priority"
                Case eFieldName.Log_ClassColor
                    FieldName = "Log_ClassColor"
                Case eFieldName.ErrorCode
                    FieldName = "ErrorCode"
                Case eFieldName.ID
                    FieldName = "ID"
                ' A value cast from an integer outside the enum yields a name no column has, so a
                ' query built from it fails instead of touching another column.
                Case Else
                    FieldName = "Log_INVALID_NAME"
            End Select
        End Function

        ''' <summary>
        ''' Columns GetDistinct can list.
        ''' </summary>
        Public Enum eGetDistinct
            Log_Type
            Log_From
            Log_Priority
            Log_ClassColor
        End Enum

        ''' <summary>
        ''' Returns the distinct values of one column as strings, in the order SQLite returns them,
        ''' since no ORDER BY is given. Returns Nothing for an unknown choice, an empty table or any
        ''' error, so callers must test for Nothing rather than for an empty list.
        ''' </summary>
        Public Function GetDistinct(ByVal DistinctWhat As eGetDistinct) As List(Of String)
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("GetDistinct " & DistinctWhat.ToString, DEBUG_DATABASE, False, False, False, False, False)
            Dim sField As String
            Select Case DistinctWhat
                Case eGetDistinct.Log_ClassColor
                    sField = FieldName(eFieldName.Log_ClassColor)
                Case eGetDistinct.Log_From
                    sField = FieldName(eFieldName.Log_From)
                Case eGetDistinct.Log_Priority
                    sField = FieldName(eFieldName.Log_Priority)
                Case eGetDistinct.Log_Type
                    sField = FieldName(eFieldName.Log_Type)
                ' An out-of-range value returns before any lock or connection is taken.
                Case Else
                    Return Nothing
            End Select

            SyncLock SyncOBJ
                Dim ADOcmd As SQLiteCommand = Nothing
                Dim ADOcn As SQLiteConnection = Nothing
                Dim ADOdr As SQLiteDataReader = Nothing
                Try
                    ADOcn = GetConnectionADODB(DBOpenMode.Read)
                    If ADOcn Is Nothing Then
                        Return Nothing
                    End If
                    Try
                        ADOcmd = ADOcn.CreateCommand
                        Dim colList As New List(Of String)
                        ' The column name comes only from FieldName, never from caller text, so it
                        ' can be placed inside the brackets directly.
                        ADOcmd.CommandText = "Select DISTINCT [" & sField & "] from Log"
                        ADOdr = ADOcmd.ExecuteReader
                        If ADOdr.HasRows Then
                            While ADOdr.Read
                                Dim column As Integer
                                For column = 0 To ADOdr.FieldCount - 1
                                    ' SQLite names the result column after the bracketed
                                    ' identifier without the brackets, so a case-insensitive
                                    ' comparison with the field name finds it.
                                    If ADOdr.GetName(column).ToLower = sField.ToLower Then
                                        ' CStr cannot convert a NULL column value, so a NULL makes
                                        ' the call end in the Catch and return Nothing. Rows
                                        ' written by AddLogRecords have no NULL text fields.
                                        colList.Add(CStr(ADOdr.Item(column)))
                                    End If
                                Next
                            End While
                            ADOdr.Close()
                            Return colList
                        Else
                            ' An empty table gives Nothing, not an empty list.
                            ADOdr.Close()
                            Return Nothing
                        End If
                    Catch ex As Exception
                        Return Nothing
                    Finally
                        ADOcmd.Dispose()
                        ADOcn.Close() : ADOcn.Dispose()
                    End Try
                Finally
                End Try
            End SyncLock
        End Function

        ''' <summary>
        ''' Points this instance at an existing database file without touching it. Later calls
        ''' normalize the path through GetConnectionADODB.
        ''' </summary>
        Public Sub SetDB(ByVal sDatapath As String)
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("SetDB(" & sDatapath & ")", DEBUG_DATABASE, False, False, False, False, False)
            mDBFileName = sDatapath
            NameSet = True
        End Sub

        ''' <summary>
        ''' Supplies the REGEXP SQL function with two arguments that GetLogMatch's
        ''' regular-expression filter uses. SQLite rewrites "X REGEXP Y" as a call regexp(Y, X), so
        ''' the pattern arrives first and the column value second.
        ''' </summary>
        <SQLiteFunctionAttribute(Name:="REGEXP", Arguments:=2, FuncType:=FunctionType.Scalar)>
        Public Class MyRegEx
            Inherits SQLiteFunction

            Public Overrides Function Invoke(args() As Object) As Object
                ' Convert.ToString turns a NULL column value into an empty string, so NULL entries
                ' are matched as empty text instead of raising an error.
                Dim pattern As String = System.Convert.ToString(args(0))
                Dim input As String = System.Convert.ToString(args(1))
                ' The result is a Boolean, which SQLite sees as 1 or 0. Matching is
                ' case-sensitive, and an invalid pattern throws, which fails the whole query so
                ' GetLogUtil logs it and returns Nothing.
                Return System.Text.RegularExpressions.Regex.IsMatch(input, pattern)
            End Function
        End Class

    End Class
End Namespace
