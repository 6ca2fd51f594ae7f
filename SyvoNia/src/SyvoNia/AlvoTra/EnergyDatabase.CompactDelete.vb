' Converts and condenses rows of the SQLite EnergyData table and deletes energy rows by date,
' device or range. ReProcessEnergyDates finds rows whose start date is stored as text containing a
' slash, re-inserts them with dates written as yyyy-MM-dd HH:mm:ss, then deletes the source rows
' by ID. Compact_Energy_Data_Util walks a list of records and merges consecutive ones with the
' same dvRef, Direction and Rate whose start falls inside a window into one running record,
' NewRec. When a group ends, StartNew deletes the detail rows in the window through
' DeleteEnergyDetail_CompactUtil, inserts NewRec, and calls NewRecSet to seed the next group.
' Database work is done under SyncLock DBLock on a fresh read-write connection that is closed in
' Finally.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Text
Imports HomeSeerAPI

Namespace SyvoNia.AlvoTra

    Partial Friend Class EnergyDatabase

        ''' <summary>
        ''' Runs one pass. The INSERT batch is executed before the DELETE batch, so if the insert
        ''' fails the sub exits and the slash-dated rows stay in place rather than being lost.
        ''' </summary>
        Private Sub ReProcessEnergyDates()
            Dim done As Boolean
            Dim SQL As String
            Dim dt As DataTable
            Dim sbSQL As StringBuilder
            Dim sConn As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            Dim dr As DataRow
            Dim cnt As Integer = 0
            Dim sep As String = ""
            Dim recordsFound As Boolean = False
            ' Holds the ID of every row written into the INSERT batch, so the DELETE step removes
            ' exactly the rows that were copied.
            Dim col As Collection = New Collection()
            ' done is set at the end of the body, so the loop body runs once per call.
            While Not done
                ' Amount_Start is cast to text so LIKE '%/%' can pick out dates stored with
                ' slashes rather than in the dash form written below.
                SQL = "SELECT ID, dvRef,Direction,Amount, cast(Amount_Start as nvarchar(10)) as Amount_Start, cast(Amount_End as nvarchar(10)) as Amount_End, Duration, Rate, UserCode " & "FROM [EnergyData] " & "WHERE " & " cast(Amount_Start as nvarchar(10)) LIKE '%/%'"
                dt = ProcessSQL(SQL)
                If dt.Rows.Count > 0 Then
                    sbSQL = New StringBuilder
                    sbSQL.Append("BEGIN TRANSACTION;")
                    For Each dr In dt.Rows
                        ' cnt Mod 100 = 0 is also true for cnt = 0, so a new INSERT ... VALUES
                        ' header starts at rows 0, 100, 200 and so on. For example, 250 rows give
                        ' three statements.
                        If ((cnt Mod 100 = 0) Or (cnt = 0)) Then sbSQL.Append("INSERT INTO [EnergyData] ([dvRef],[Direction],[Amount],[Amount_Start],[Amount_End],[Duration],[Rate],[UserCode]) VALUES ")

                        ' Rows are checked again, so only slash-dated starts are added to col and
                        ' to the batch.
                        If InStr(CStr(dr.Item("Amount_Start")), "/") <> 0 Then
                            recordsFound = True
                            col.Add(dr.Item("ID"))
                            ' CDate parses the slash text, and the date is rewritten in sortable
                            ' invariant form to match the string comparisons used by the Delete
                            ' methods. Numbers use InvariantCulture so decimals are written with a
                            ' period whatever the machine culture.
                            sbSQL.Append("(" & dr.Item("dvRef") & "," & dr.Item("Direction") & "," & Convert.ToString(dr.Item("Amount"), CultureInfo.InvariantCulture) & ",'" & CDate(dr.Item("Amount_Start")).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "','" & CDate(dr.Item("Amount_End")).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'," & Convert.ToString(dr.Item("Duration"), CultureInfo.InvariantCulture) & "," & Convert.ToString(dr.Item("Rate"), CultureInfo.InvariantCulture) & "," & dr.Item("UserCode") & ")")
                        End If
                        cnt += 1
                        ' A semicolon closes each statement after every 100th row and after the
                        ' last row; other rows are followed by a comma. With 250 rows, rows 100,
                        ' 200 and 250 end with a semicolon.
                        If ((cnt Mod 100 = 0) Or (cnt = dt.Rows.Count)) Then
                            sep = ";"
                        Else
                            sep = ","
                        End If
                        sbSQL.Append(sep)

                    Next
                    ' BEGIN and END TRANSACTION wrap every statement in the batch, so the inserts
                    ' are committed together.
                    sbSQL.Append("END TRANSACTION;")
                    ' The database is only opened when at least one row qualified.
                    If recordsFound Then
                        sConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                        If Not sConn Is Nothing Then
                            SyncLock DBLock
                                Try
                                    command = sConn.CreateCommand
                                    command.CommandText = sbSQL.ToString
                                    command.ExecuteNonQuery()
                                Catch ex As Exception
                                    WriteMon("Error", "Exception editing record(s) in the ENERGY database(" & Erl.ToString & "): " & ex.Message)
                                    ' Leaving here skips the DELETE batch. Finally still disposes
                                    ' the command and closes the connection.
                                    Exit Sub
                                Finally
                                    command.Dispose()
                                    sConn.Close()
                                    sConn.Dispose()
                                End Try
                            End SyncLock
                            ' Second batch: DELETE ... WHERE ID IN(...) statements of up to 100
                            ' IDs each, inside one transaction.
                            sbSQL = New StringBuilder
                            sbSQL.Append("BEGIN TRANSACTION;")

                            ' cnt is reset so the groups of 100 are counted from the first ID
                            ' again.
                            cnt = 0
                            For Each i As String In col
                                If ((cnt Mod 100 = 0) Or (cnt = 0)) Then sbSQL.Append("DELETE FROM [EnergyData] WHERE ID IN(")
                                sbSQL.Append(i)
                                cnt += 1
                                ' The IN list is closed after every 100th ID and after the last.
                                ' For example, 150 IDs give one list of 100 and one of 50.
                                If ((cnt Mod 100 = 0) Or (cnt = col.Count)) Then
                                    sep = ");"
                                Else
                                    sep = ","
                                End If
                                sbSQL.Append(sep)

                            Next
                            sbSQL.Append("END TRANSACTION;")

                            ' A new connection is needed because the one used for the insert was
                            ' closed and disposed in Finally.
                            sConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                            If Not sConn Is Nothing Then
                                SyncLock DBLock
                                    Try
                                        command = sConn.CreateCommand
                                        command.CommandText = sbSQL.ToString
                                        command.ExecuteNonQuery()
                                    Catch ex As Exception
                                        WriteMon("Error", "Exception deleting record(s) from the ENERGY database(" & Erl.ToString & "): " & ex.Message)
                                    Finally
                                        command.Dispose()
                                        sConn.Close()
                                        sConn.Dispose()
                                    End Try
                                End SyncLock
                            Else
                                WriteMon("Error", "Exception opening connection to the ENERGY database for deleting dates.")
                            End If
                        Else
                            WriteMon("Error", "Exception opening connection to the ENERGY database for editing dates.")
                        End If
                    End If
                End If
                done = True
            End While

        End Sub


        ''' <summary>
        ''' Compacts (or condenses) the energy detail data
        ''' </summary>
        ''' <param name="col"></param>
        ''' <param name="Interval"></param>
        ''' <returns>True if successful, false if not</returns>
        ''' <remarks>See comments in the routine below</remarks>
        Private Function Compact_Energy_Data_Util(ByRef col As List(Of EnergyAPIModule.EnergyData), Interval As TimeSpan) As Boolean

            ' NewRec is the running compacted record, and ToDelete holds the detail records merged
            ' into it. NewRecSet replaces both each time a group begins, and StartNew checks
            ' ToDelete's count before deleting.
            Dim ToDelete As List(Of EnergyAPIModule.EnergyData) = Nothing
            Dim NewRec As EnergyAPIModule.EnergyData = Nothing
            Dim ED As EnergyAPIModule.EnergyData = Nothing
            Dim NewRecAdded As Boolean = False

            Try
                ' A null or empty list returns False, so callers see that no compaction was done.
                If col Is Nothing Then Return False
                If col.Count < 1 Then Return False

                ' if interval is one day and we have 5 minute detail data, then the 
                ' interval is 23 hours and 55 minutes. i.e., we just want data that is within that range.
                ' If the interval is 30 then we just take anything on the same day as the start date
                ' we look at the Utility time-stamp datatype when receiving the interval.
                ' a timestamp indicating 30 days will return a TimeSpan of Days as 30.

                For Each ED In col
                    ' Null entries are skipped without closing the current group.
                    If ED Is Nothing Then Continue For
                    ' The first usable record seeds NewRec. If NewRecSet rejects it (MinValue
                    ' dates or dvRef below 1), NewRec stays Nothing and the next record is tried.
                    If NewRec Is Nothing Then
                        Compact_Energy_Data_Util_NewRecSet(NewRec, ED, Interval, ToDelete)
                        Continue For
                    Else
                        ' Don't add a record to a dis-imilar master record.
                        ' Otherwise delta could be incorrect
                        If ED.dvRef <> NewRec.dvRef Then
                            Compact_Energy_Data_Util_StartNew(NewRec, ED, Interval, ToDelete)
                            Continue For
                        End If
                        If ED.Direction <> NewRec.Direction Then
                            Compact_Energy_Data_Util_StartNew(NewRec, ED, Interval, ToDelete)
                            Continue For
                        End If
                        ' Only records with exactly the same Rate are merged. A rate change closes
                        ' the group even when the record falls inside the window.
                        If ED.Rate <> NewRec.Rate Then
                            Compact_Energy_Data_Util_StartNew(NewRec, ED, Interval, ToDelete)
                            Continue For
                        End If

                        ' Does the record contain data for the same interval?
                        NewRecAdded = False
                        ' A record joins the group only if it starts at or after NewRec's start
                        ' and either starts at or before NewRec's end, or ends at or before it.
                        ' For example, with a window of 00:00–23:55, a record at 10:00–10:05
                        ' joins. Because each record is compared only with the current NewRec, the
                        ' list must be ordered by device, direction, rate and time for groups to
                        ' form.
                        If ((ED.Amount_Start.Subtract(NewRec.Amount_Start)).Ticks >= 0) Then
                            If (NewRec.Amount_End.Subtract(ED.Amount_Start)).Ticks >= 0 Then
                                NewRecAdded = True
                            ElseIf NewRec.Amount_End.Subtract(ED.Amount_End).Ticks >= 0 Then
                                NewRecAdded = True
                            End If
                        End If

                        If NewRecAdded Then
                            Dim Reason As String = ""
                            ' A failed add stops the whole run. Groups already written by StartNew
                            ' stay in the database.
                            If Compact_Energy_Data_Util_AddRec(NewRec, ED, ToDelete, Reason) Then
                                Continue For
                            Else
                                ' Bail because of a serious error
                                WriteMon("Warning", "Stopping Energy database compaction due to error adding to the compact record: " & Reason)
                                Return False
                            End If
                        Else
                            ' A record outside the window closes the current group and seeds the
                            ' next one.
                            Compact_Energy_Data_Util_StartNew(NewRec, ED, Interval, ToDelete)
                        End If
                    End If
                Next
                ' The last group is flushed after the loop. Passing Nothing as ED makes NewRecSet
                ' exit without starting another record.
                If Not NewRec Is Nothing Then Compact_Energy_Data_Util_StartNew(NewRec, Nothing, Interval, ToDelete)
            Catch ex As Exception
                ' Any exception is logged together with the interval, and False is returned.
                WriteMon("Error", "Exception in main energy database compaction utility for Interval = " & Interval.ToString & ":=" & ex.Message)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Adds the Energy Detail object to the NewRec object
        ''' </summary>
        ''' <param name="NewRec"></param>
        ''' <param name="ED"></param>
        ''' <param name="ToDelete">The record will be addede to this container for later deletion</param>
        ''' <returns></returns>
        Private Function Compact_Energy_Data_Util_AddRec(ByRef NewRec As EnergyAPIModule.EnergyData, ByRef ED As EnergyAPIModule.EnergyData, ByRef ToDelete As List(Of EnergyAPIModule.EnergyData), ByRef Reason As String) As Boolean
            ' Reason is cleared so that only failure paths leave text in it for the caller's
            ' warning.
            Reason = ""
            Try
                If NewRec Is Nothing Then
                    Reason = "NewRec is Nothing"
                    Return False
                End If
                ' These guards match the checks NewRecSet makes on a record before seeding, so a
                ' badly seeded record is never extended.
                If NewRec.Amount_Start = Date.MinValue Then
                    Reason = "NewRec.Amount_Start is Date.MinValue"
                    Return False
                End If
                If NewRec.Amount_End = Date.MinValue Then
                    Reason = "NewRec.Amount_End is Date.MinValue"
                    Return False
                End If
                If NewRec.dvRef < 1 Then
                    Reason = "NewRec.dvRef < 1"
                    Return False
                End If
                ' ToDelete is passed ByRef, so a list created here is also seen by the caller and
                ' by StartNew.
                If ToDelete Is Nothing Then ToDelete = New List(Of EnergyAPIModule.EnergyData)

                ' From Compact_Energy_Data_Util these three checks always pass, because records
                ' that differ in Direction, Rate or dvRef are sent to StartNew before AddRec is
                ' called.
                If NewRec.Direction <> ED.Direction Then
                    Reason = "NewRec.Direction <> ED.Direction"
                    Return False ' don't add
                End If
                If NewRec.Rate <> ED.Rate Then
                    Reason = "NewRec.Rate <> ED.Rate"
                    Return False  ' don't add
                End If
                If NewRec.dvRef <> ED.dvRef Then
                    Reason = "NewRec.dvRef <> ED.dvRef"
                    Return False ' don't add
                End If

                ' Amounts are summed, so the compacted record carries the total of every merged
                ' detail row.
                NewRec.Amount += ED.Amount
                ' We need to LOAD rate, use it to recover power, then DIVIDE by number of rates to get average power level.
                If NewRec.Rate = 0 Then
                    NewRec.Rate = ED.Rate
                Else
                    ' Rates are averaged pairwise: merging rates 10 and 20 gives 15. In the
                    ' caller's path the rates are equal, so Rate stays unchanged.
                    If ED.Rate <> 0 Then NewRec.Rate = (NewRec.Rate + ED.Rate) / 2  ' average power consumption as we go
                End If

                ' Due to a bug (Release 30 SEP 2013, build 347) duration (in seconds) wasn');t put in the database. We cal calculate the duration from the start and end times
                If ED.Duration = 0 Then
                    ' The duration is only derived when both timestamps are neither MinValue nor
                    ' MaxValue. A 10:00 to 10:05 record yields 300 seconds, and any exception
                    ' leaves Duration at 0.
                    Try
                        If ED.Amount_Start <> Date.MinValue Then
                            If ED.Amount_Start <> Date.MaxValue Then
                                If ED.Amount_End <> Date.MinValue Then
                                    If ED.Amount_End <> Date.MaxValue Then
                                        Dim ts As TimeSpan = ED.Amount_End.Subtract(ED.Amount_Start)
                                        ED.Duration = Convert.ToInt64(ts.TotalSeconds)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' Duration is the sum of the merged rows' durations, not the span of the window.
                ' Two 300-second rows give 600.
                NewRec.Duration += ED.Duration

                ' User optional code mostly zero.
                If NewRec.UserCode = 0 Then
                    ' The first non-zero user code found in the group is kept.
                    If ED.UserCode <> 0 Then NewRec.UserCode = ED.UserCode
                End If

                ' The record is listed so that StartNew knows the group has detail rows to remove.
                ToDelete.Add(ED)
                Reason = ""
                Return True
            Catch ex As Exception
                WriteMon("Error", "Exception adding energy detail to a new compact record: " & ex.Message)
                Reason = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Saves the current NewRec, add the record to the database, and starts a new record
        ''' </summary>
        ''' <param name="NewRec"></param>
        ''' <param name="ED"></param>
        ''' <param name="Interval"></param>
        ''' <remarks></remarks>
        Private Sub Compact_Energy_Data_Util_StartNew(ByRef NewRec As EnergyAPIModule.EnergyData, ByRef ED As EnergyAPIModule.EnergyData, ByRef Interval As TimeSpan, ByRef ToDelete As List(Of EnergyAPIModule.EnergyData))

            ' DeleteCount stays 0 when ToDelete is empty or Nothing, which triggers the warning
            ' below.
            Dim DeleteCount As Integer = 0
            Try

                If Not NewRec Is Nothing Then
                    ' An unusable NewRec ends the sub before NewRecSet runs, so ED does not seed a
                    ' new group and NewRec is left as it was.
                    If NewRec.Amount_Start = Date.MinValue Then Exit Sub
                    If NewRec.Amount_End = Date.MinValue Then Exit Sub
                    If NewRec.dvRef < 1 Then Exit Sub

                    ' AddDataRecords takes a list, so NewRec is wrapped in a one-item list.
                    Dim ED1 As New List(Of EnergyAPIModule.EnergyData)
                    ED1.Add(NewRec)
                    ' delete all records with the same dvRef between the start and end
                    ' Must Call the underlying call to order parameters to delete as there is a variation based upon passed values
                    If Not ToDelete Is Nothing Then
                        ' Deletion must come before the insert. The range query matches
                        ' Amount_Start >= start and Amount_End <= end, which the compacted row
                        ' itself would satisfy, so inserting first would remove it. The query
                        ' filters on dvRef and Direction but not on Rate.
                        If ToDelete.Count > 0 Then DeleteCount = DeleteEnergyDetail_CompactUtil(NewRec.Amount_Start, NewRec.Amount_End, NewRec.dvRef, NewRec.Direction)
                    End If
                    Dim sReason As String = ""
                    ' We need to verify that there was been no previously compacted record for the same date.
                    ' If so, then it is possible the data has been compacted twice. Meaning we have another
                    ' detail entry left over.
                    If DeleteCount = 0 Then
                        sReason = "Failed to remove energy database detail records prior to adding a compacted record result. Expected to remove "
                        sReason &= "approximately " & ToDelete.Count.ToString & " records for device Ref=" & NewRec.dvRef.ToString
                        WriteMon("Error", sReason)

                        sReason = "Compacted record to be added has Amount=" & NewRec.Amount.ToString & "W, Starting " & NewRec.Amount_Start.ToString
                        sReason &= ", Ending " & NewRec.Amount_End.ToString & ", " & NewRec.Direction.ToString & " at rate " & NewRec.Rate.ToString
                        sReason &= ", for a " & NewRec.Device.ToString & " device with a user code (optional) of " & NewRec.UserCode.ToString
                        WriteMon("Warning", sReason)
                        WriteMon("Warning", "The above record may have duplicate entries in the database for the detail!")
                    End If
                    ' The compacted record is inserted whatever the delete result was, which is
                    ' why the warning above speaks of possible duplicates.
                    If Not AddDataRecords(ED1) Then
                        sReason = "Failed to ADD energy database compacted detail record. "
                        sReason &= "Record for device Ref=" & NewRec.dvRef.ToString
                        WriteMon("Error", sReason)

                        sReason = "Compacted record (failure) has Amount=" & NewRec.Amount.ToString & "W, Starting " & NewRec.Amount_Start.ToString
                        sReason &= ", Ending " & NewRec.Amount_End.ToString & ", " & NewRec.Direction.ToString & " at rate " & NewRec.Rate.ToString
                        sReason &= ", for a " & NewRec.Device.ToString & " device with a user code (optional) of " & NewRec.UserCode.ToString
                        WriteMon("Error", sReason)
                    End If
                End If

                ' Seeds the next group from ED. When ED is Nothing, as in the final flush, NewRec
                ' and ToDelete are left unchanged.
                Compact_Energy_Data_Util_NewRecSet(NewRec, ED, Interval, ToDelete)

            Catch ex As Exception
                WriteMon("Error", "Exception in Energy database compact utility (StartNew): " & ex.Message)
            End Try

        End Sub
        ''' <summary>
        ''' Builds a new compacted record from ED and resets ToDelete to a list holding only ED. An
        ''' unusable ED exits early and leaves NewRec and ToDelete as they were.
        ''' </summary>
        Private Sub Compact_Energy_Data_Util_NewRecSet(ByRef NewRec As EnergyAPIModule.EnergyData, ByRef ED As EnergyAPIModule.EnergyData, ByRef Interval As TimeSpan, ByRef ToDelete As List(Of EnergyAPIModule.EnergyData))
            Try
                If ED Is Nothing Then Exit Sub
                If ED.Amount_Start = Date.MinValue Then Exit Sub
                If ED.Amount_End = Date.MinValue Then Exit Sub
                If ED.dvRef < 1 Then Exit Sub

                NewRec = New EnergyAPIModule.EnergyData(ED.Direction)
                NewRec.Amount = ED.Amount
                ' Due to a bug (Release 30 SEP 2013, build 347) duration (in seconds) wasn');t put in the database. We cal calculate the duration from the start and end times
                If ED.Duration = 0 Then
                    Try
                        ' The span is converted to whole seconds. For example, 10:00 to 10:15
                        ' gives 900, and an exception leaves Duration at 0.
                        Dim ts As TimeSpan = ED.Amount_End.Subtract(ED.Amount_Start)
                        ED.Duration = CType(ts.TotalSeconds, Int64)
                    Catch ex As Exception

                    End Try
                End If
                NewRec.Duration = ED.Duration
                NewRec.Amount_Start = ED.Amount_Start
                Dim end_date As Date
                ' At this point you'll need to test whether the interval is 30 days
                ' if so, then 30 days is not the interval, it is instead to the end
                ' of the month of starting occurance.
                If Interval.Days = 30 Then
                    Dim dte As Date = NewRec.Amount_Start.AddMonths(1)
                    end_date = New Date(dte.Year, dte.Month, 1)
                    end_date = end_date.Subtract(New TimeSpan(0, 0, 0, 0, 1))
                Else
                    ' Otherwise the window is start plus Interval. For example, 00:00 plus 23h55m
                    ' gives 23:55.
                    end_date = NewRec.Amount_Start.Add(Interval)
                End If
                ' Amount_End is the window end, not ED's own end. Later records are tested against
                ' it, and StartNew uses it as the upper bound for deletion.
                NewRec.Amount_End = end_date  ' add the interval to the start
                NewRec.Device = ED.Device
                NewRec.dvRef = ED.dvRef
                NewRec.Rate = ED.Rate
                NewRec.UserCode = ED.UserCode
                ' A fresh list replaces the previous group's list, so each group deletes only when
                ' it has its own detail rows.
                ToDelete = New List(Of EnergyAPIModule.EnergyData)
                ToDelete.Add(ED)
            Catch ex As Exception
                WriteMon("Error", "Exception in Energy database compact utility (NewRec Set): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Remove detailed energy information from the database
        ''' </summary>
        ''' <param name="EarlierThan"></param>
        ''' <returns>-1 on failure or exception, or number of records removed</returns>
        ''' <remarks></remarks>
        Public Function DeleteEnergyDetail(EarlierThan As DateTime) As Integer
            ' Logged only when the DEBUG_DATABASE bit is set in gDebug.
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("DeleteEnergy(Date=" & EarlierThan.ToString & ")", DEBUG_DATABASE)
            Dim sConn As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            SyncLock DBLock
                sConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                ' The connection is opened inside the lock, and -1 signals that no connection was
                ' available.
                If sConn Is Nothing Then Return -1
                Try

                    command = sConn.CreateCommand
                    ' Dates are compared as text. This orders correctly because yyyy-MM-dd
                    ' HH:mm:ss sorts the same way chronologically and as a string. The test is
                    ' strictly less-than, so rows starting exactly at EarlierThan are kept.
                    command.CommandText = "DELETE from [EnergyData] where [Amount_Start] < '" & EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                    ' Returns the affected row count. Finally disposes the command and closes the
                    ' connection before the value reaches the caller.
                    Return command.ExecuteNonQuery
                Catch ex As Exception
                    WriteMon("Error", "Delete (Energy/Date) Error: " & ex.Message)
                    Return -1
                Finally
                    command.Dispose()
                    sConn.Close()
                    sConn.Dispose()
                End Try
            End SyncLock
        End Function ' DeleteEnergyDetail

        ''' <summary>
        ''' Delete Energy detail from a specific sensor and before a specific date
        ''' </summary>
        ''' <param name="EarlierThan"></param>
        ''' <param name="dvRef"></param>
        ''' <returns>-1 on failure or exception, or the number of records removed on success</returns>
        ''' <remarks></remarks>
        Public Function DeleteEnergyDetail(EarlierThan As DateTime, dvRef As Integer) As Integer
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("DeleteEnergy(Date=" & EarlierThan.ToString & ", dvRef=" & dvRef.ToString & ")", DEBUG_DATABASE)
            Dim sConn As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            SyncLock DBLock
                sConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If sConn Is Nothing Then Return -1
                Try
                    command = sConn.CreateCommand
                    ' Same date cut-off as the overload above, restricted to one device. dvRef is
                    ' formatted with Database_Utils.P.
                    command.CommandText = "DELETE from [EnergyData] where [Amount_Start] < '" & EarlierThan.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "' AND [dvRef] = " & dvRef.ToString(Database_Utils.P)
                    Return command.ExecuteNonQuery()
                Catch ex As Exception
                    WriteMon("Error", "Delete (Energy/Date/Ref) Error: " & ex.Message)
                    Return -1
                Finally
                    command.Dispose()
                    sConn.Close()
                    sConn.Close()
                End Try
            End SyncLock
        End Function ' DeleteEnergyDetail(DateTime, dvRef)

        ''' <summary>
        ''' Utility to remove compacted data, but the start and end dates MUST be explicitly set.
        ''' </summary>
        ''' <param name="StartDate"></param>
        ''' <param name="EndDate"></param>
        ''' <param name="dvRef"></param>
        ''' <param name="Direction"></param>
        ''' <returns></returns>
        Public Function DeleteEnergyDetail_CompactUtil(StartDate As DateTime, EndDate As DateTime, dvRef As Integer, Direction As EnergyAPIModule.enumEnergyDirection) As Integer
            If (gDebug And DEBUG_DATABASE) = DEBUG_DATABASE Then WriteDebugLog("DeleteEnergyDetail_Compact(Start=" & StartDate.ToString & ", End=" & EndDate.ToString & ", dvRef=" & dvRef.ToString & ", Direction=" & Direction.ToString & ")", DEBUG_DATABASE)
            Dim sConn As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            SyncLock DBLock
                sConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If sConn Is Nothing Then Return -1
                Try
                    command = sConn.CreateCommand
                    ' Both bounds are inclusive, and a row must lie wholly inside the range. A row
                    ' starting before StartDate or ending after EndDate is kept. Direction is
                    ' written as its integer value.
                    command.CommandText = "DELETE from [EnergyData] where [Amount_Start] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "' AND [Amount_End] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "' AND [Direction] = " & Convert.ToInt32(Direction).ToString(Database_Utils.P) & " AND [dvRef] = " & dvRef.ToString(Database_Utils.P)
                    ' The count returned here is what StartNew checks for zero.
                    Return command.ExecuteNonQuery
                Catch ex As Exception
                    WriteMon("Error", "Delete (Energy/Date/Date/Ref/Direction) Error: " & ex.Message)
                    Return -1
                Finally
                    command.Dispose()
                    sConn.Close()
                    sConn.Close()
                End Try
            End SyncLock
        End Function ' DeleteEnergyDetail_CompactUtil

        ''' <summary>
        ''' Updates Energy database when a device is deleted and its energy data should be purged.
        ''' </summary>
        ''' <param name="dvRef"></param>
        ''' <returns>True is successful</returns>
        ''' <remarks></remarks>
        Public Function DeleteEnergy(dvRef As Integer) As Boolean
            Call fDEBUG_DATABASE("DeleteEnergy(dvRef=" & dvRef.ToString & ")")
            Dim sConn As SQLiteConnection = Nothing
            Dim command As SQLiteCommand = Nothing
            SyncLock DBLock
                sConn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If sConn Is Nothing Then Return False
                Try
                    command = sConn.CreateCommand
                    ' Detail rows in EnergyData are removed first, then the device's rows in
                    ' Energy, using the same command object.
                    command.CommandText = "DELETE from [EnergyData] where [dvRef] = " & dvRef.ToString(Database_Utils.P)
                    Dim nDetail As Integer = command.ExecuteNonQuery()
                    command.CommandText = "DELETE from [Energy] where [dvRef] = " & dvRef.ToString(Database_Utils.P)
                    Dim nMaster As Integer = command.ExecuteNonQuery()
                    ' Reports both counts. True is returned even when no rows matched.
                    Call fDEBUG_DATABASE("Energy database Delete removed " & nMaster.ToString & " Master record and " & nDetail.ToString & " detail records for device with reference " & dvRef.ToString)
                    Return True
                Catch ex As Exception
                    ' Any failure in either delete returns False. If the second statement fails,
                    ' the detail rows already deleted stay deleted.
                    WriteMon("Error", "Delete (Energy(all)/dvRef) Error: " & ex.Message)
                    Return False
                Finally
                    command.Dispose()
                    sConn.Close()
                    sConn.Dispose()
                End Try
            End SyncLock
        End Function ' DeleteEnergy(dvRef)

    End Class

End Namespace
