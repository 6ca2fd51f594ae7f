' Reads and writes energy data in a SQLite database: it rewrites an Energy row, reads EnergyData
' rows filtered by time range and device references, and inserts or updates saved graph
' definitions and graph data settings. Each method that touches the database takes DBLock, gets a
' connection from GetConnectionADODB in Read or ReadWrite mode, and closes and disposes that
' connection in a Finally block before releasing the lock. The query methods only build SQL text
' and hand it to GetEnergyDataUtil, which maps result columns by name onto EnergyData objects, so
' one reader serves both a fixed column list and SELECT *. Failures are logged through WriteMon
' and reported to the caller as False, Nothing, an empty list or 0 rather than thrown.
#Region "Imports"
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Text
Imports System.Threading

#End Region

Namespace SyvoNia.AlvoTra
Partial Class EnergyDatabase

#Region "DB Locks"

#End Region

#Region "Save/Update Funtions"

    ''' <summary>
    ''' Overwrites every listed column of the Energy row whose dvRef equals E.dvRef; dvRef is set to
    ''' its own value. Returns True once the commit succeeds even if no row matched, because the row
    ''' count from ExecuteNonQuery is not checked. Returns False for a Nothing argument, a missing
    ''' connection or any exception. E is never reassigned.
    ''' </summary>
    Private Function UpdateEnergyRecord(ByRef E As EnergyMod.Energy) As Boolean
        If E Is Nothing Then Return False
        fDEBUG_DATABASE("UpdateEnergyRecord(Ref=" & E.dvRef.ToString & ")")
        Dim dbConnection As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        ' The lock is held from opening the connection until it is closed, so no other DBLock
        ' method in this class runs against the database in between; a Return inside the block
        ' still releases the lock.
        SyncLock DBLock
            dbConnection = GetConnectionADODB(DBOpenMode.ReadWrite)
            ' Returning here happens before the Try, so the Finally block that disposes the
            ' connection does not run on this path.
            If dbConnection Is Nothing Then Return False
            Dim trans As SQLiteTransaction = Nothing

            Try
                command = dbConnection.CreateCommand
                trans = dbConnection.BeginTransaction

                Dim SQ As New StringBuilder
                SQ.Append("UPDATE [Energy] SET ")

                SQ.Append("[dvRef]=")
                SQ.Append(E.dvRef.ToString(P) & ",")
                SQ.Append("[Name]=")
                SQ.Append(DBTextQ(E.Name) & ",")

                SQ.Append("[Location]=")
                SQ.Append(DBTextQ(E.Location) & ",")
                SQ.Append("[Location2]=")
                SQ.Append(DBTextQ(E.Location2) & ",")

                SQ.Append("[DateAdded]=")
                SQ.Append(DBDateQ(E.DateAdded) & ",")

                SQ.Append("[EnergyType]=")
                ' The enum is stored as its integer value. This is the last SET clause, so it has
                ' no trailing comma before the WHERE.
                SQ.Append(Convert.ToInt32(E.EnergyType).ToString(P))

                ' The row is matched on the same dvRef that was written, so for dvRef 42 the
                ' statement ends with "[EnergyType]=n WHERE [dvRef]=42;".
                SQ.Append(" WHERE [dvRef]=" & E.dvRef.ToString(P))
                SQ.Append(";")

                command.CommandText = SQ.ToString
                command.ExecuteNonQuery()

                ' Commit is reached only after the update succeeds; on an exception the
                ' transaction is disposed uncommitted in Finally, which rolls it back under
                ' ADO.NET rules.
                trans.Commit()
                Return True
            Catch e1 As SQLiteException
                WriteMon("Error", "SQL Exception updating energy record in the ENERGY database: " & e1.Message & ", Code=" & e1.ErrorCode.ToString & ", Link=" & e1.HelpLink, "", 0, "HomeSeer", 0, True, 0, 0)

                Return False
            Catch ex As Exception
                WriteMon("Error", "Exception updating energy record in the ENERGY database: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return False
            Finally
                ' trans is still Nothing when CreateCommand or BeginTransaction threw, hence the
                ' check.
                If trans IsNot Nothing Then trans.Dispose()
                command.Dispose()

                dbConnection.Close()
                dbConnection.Dispose()
            End Try
        End SyncLock

    End Function

#End Region

#Region "Get Energy Data"

    ''' <summary>
    ''' Fetches the single EnergyData row with the highest id. Returns Nothing when the table is
    ''' empty, when the query yields no rows, or on an exception.
    ''' </summary>
    Public Function GetEnergyLast() As HomeSeerAPI.EnergyAPIModule.EnergyData
        Try
            ' The explicit column list works with GetEnergyDataUtil because that method looks each
            ' column up by name and skips any it cannot find.
            Dim sSQL As String = "SELECT id, dvref, amount, duration, amount_start, amount_end, rate, usercode, direction FROM EnergyData" & " ORDER BY id DESC LIMIT 1"
            Dim EDL As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = GetEnergyDataUtil(sSQL)

            If EDL Is Nothing Then Return Nothing

            ' GetEnergyDataUtil returns an empty list, not Nothing, for an empty table or a failed
            ' read, so this Count check is what yields Nothing in those cases.
            If EDL.Count = 0 Then Return Nothing

            Return EDL.Item(0)

        Catch ex As Exception
            WriteMon("Error", "Exception retrieving energy data last record, Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The start date passed differs from the StartDate sentinel, so the all-defaults guard below
    ''' does not return an empty list. The end date equals the EndDate sentinel, so the only filter
    ''' is an Amount_Start lower bound, and dvRef "-1" adds no device filter.
    ''' </summary>
    Public Function GetAllEnergyData() As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        ' Get all energy data
        Return GetEnergyDataMatch_byDate("-1", #4/1/1966#, #12/31/2999#)
    End Function

    ''' <summary>
    ''' The three defaults act as sentinels meaning "no filter". Each argument that differs from its
    ''' sentinel adds one clause, and the clauses are joined with AND. Returns Nothing only if
    ''' GetEnergyDataUtil throws.
    ''' </summary>
    Public Function GetEnergyDataMatch_byDate(Optional ByVal dvRef As String = "-1", _
                                    Optional ByVal StartDate As DateTime = #1/1/1900#, _
                                    Optional ByVal EndDate As DateTime = #12/31/2999# _
                            ) As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)

        ' When all three arguments are sentinels the method returns an empty list without
        ' querying. Callers that want every row go through GetAllEnergyData instead.
        If (StartDate = #1/1/1900#) And (EndDate = #12/31/2999#) And (dvRef = "-1") Then
            Return New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        End If

        Dim sSQL As String = ""
        Dim sSelect As String = "SELECT * from [EnergyData]"
        Dim sFilter As String = ""


        If Not StartDate = #1/1/1900# Then
            ' Amount_Start >= startdate
            If StringIsNullOrEmpty(sFilter) Then sFilter = " WHERE " Else sFilter &= " AND "
            ' Dates are compared as text in the fixed-width yyyy-MM-dd HH:mm:ss form under the
            ' invariant culture, so lexical order matches time order only if the stored values use
            ' the same form.
            sFilter &= "[Amount_Start] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End If

        If Not EndDate = #12/31/2999# Then
            ' Amount_End <= enddate
            If StringIsNullOrEmpty(sFilter) Then sFilter = " WHERE " Else sFilter &= " AND "
            sFilter &= "[Amount_End] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End If

        ' This is a plain string comparison, so " -1" with a space is not treated as the sentinel.
        ' It goes through FormatDvRefList and becomes a filter on dvRef = -1.
        If Not dvRef = "-1" Then
            Dim sRefs As String = FormatDvRefList(dvRef)
            ' Any non-integer part in the list makes the whole call return an empty list rather
            ' than drop the bad entry.
            If sRefs Is Nothing Then Return New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
            If StringIsNullOrEmpty(sFilter) Then sFilter = " WHERE " Else sFilter &= " AND "
            ' A single reference uses "=", while a comma list uses IN. For example, "12, 7"
            ' becomes "[dvRef] IN (12,7)" and "12" becomes "[dvRef] = 12".
            If dvRef.Contains(",") Then
                sFilter &= "[dvRef] IN (" & sRefs & ")"
            Else
                sFilter &= "[dvRef] = " & sRefs
            End If

        End If

        ' Rows come back in Amount_Start order across all matched devices.
        sSQL = sSelect & sFilter & " order by [Amount_Start]"

        Try
            Return GetEnergyDataUtil(sSQL)

        Catch ex As Exception
            WriteMon("Error", "Exception retrieving energy data entries using statement: //" & sSQL & "//, Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same sentinel filtering as GetEnergyDataMatch_byDate, but the device filter always uses IN
    ''' and the rows are grouped by device and then direction. dvRef must be convertible by CDbl:
    ''' the conversion runs before the Try, so a non-numeric value throws to the caller.
    ''' </summary>
    Public Function GetEnergyDataMatch_byDevice_Date(Optional ByVal dvRef As String = "-1", _
                                    Optional ByVal StartDate As DateTime = #1/1/1900#, _
                                    Optional ByVal EndDate As DateTime = #12/31/2999# _
                            ) As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)

        If (StartDate = #1/1/1900#) And (EndDate = #12/31/2999#) And (dvRef = "-1") Then
            Return New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        End If

        Dim sSQL As String = ""
        Dim sSelect As String = "SELECT * from [EnergyData]"
        Dim sFilter As String = ""


        If Not StartDate = #1/1/1900# Then
            ' Amount_Start >= startdate
            If StringIsNullOrEmpty(sFilter) Then sFilter = " WHERE " Else sFilter &= " AND "
            sFilter &= "[Amount_Start] >= '" & StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End If

        If Not EndDate = #12/31/2999# Then
            ' Amount_End <= enddate
            If StringIsNullOrEmpty(sFilter) Then sFilter = " WHERE " Else sFilter &= " AND "
            sFilter &= "[Amount_End] <= '" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End If

        ' The device filter is skipped when CDbl yields -1 or less, which covers the "-1"
        ' sentinel. The converted number is used only for this test; the list itself comes from
        ' FormatDvRefList.
        If CDbl(dvRef) > -1 Then
            Dim sRefs As String = FormatDvRefList(dvRef)
            If sRefs Is Nothing Then Return New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
            If StringIsNullOrEmpty(sFilter) Then sFilter = " WHERE " Else sFilter &= " AND "
            sFilter &= "[dvRef] IN (" & sRefs & ")"
        End If

        ' The sort keeps each device's consumed and produced rows in separate runs, each in
        ' start-time order.
        sSQL = sSelect & sFilter & " order by [dvRef], [Direction], [Amount_Start] ASC"

        Try
            Return GetEnergyDataUtil(sSQL)

        Catch ex As Exception
            WriteMon("Error", "Exception retrieving energy data entries using statement: //" & sSQL & "//, Exception=" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits on commas, trims each part and parses it as an invariant-culture integer, then
    ''' rejoins the canonical digits with commas. For example, " 12, 7" becomes "12,7". An empty
    ''' part, as in "12,,7", or any non-integer part returns Nothing, so only integer text reaches
    ''' the SQL.
    ''' </summary>
    Private Shared Function FormatDvRefList(ByVal dvRef As String) As String
        If dvRef Is Nothing Then Return Nothing
        Dim refs As New List(Of String)
        For Each part As String In dvRef.Split(","c)
            Dim n As Integer
            If Not Integer.TryParse(part.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return Nothing
            refs.Add(n.ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", refs)
    End Function

    ''' <summary>
    ''' Runs any SELECT text and turns each row into an EnergyData. Returns an empty list for empty
    ''' SQL, for a missing connection, for no rows, or on any read error.
    ''' </summary>
    Private Function GetEnergyDataUtil(ByVal sq1 As String) As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        fDEBUG_DATABASE("GetEnergyDataUtil")
        Dim EnergyDataList As New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)

        If StringIsNullOrEmpty(sq1) Then Return EnergyDataList
        Dim dbConnection As SQLiteConnection = Nothing
        SyncLock DBLock
            dbConnection = GetConnectionADODB(EnergyDatabase.DBOpenMode.Read)
            If dbConnection Is Nothing Then Return EnergyDataList
            Try
                Using command As SQLiteCommand = dbConnection.CreateCommand()
                    command.CommandText = sq1
                    Using dbReader As SQLiteDataReader = command.ExecuteReader()
                        If Not dbReader Is Nothing Then
                            If dbReader.HasRows Then
                                ' -1 marks a column absent from the result. GetOrdinal throws for
                                ' an unknown name, and each empty Catch leaves the index at -1 so
                                ' that field is skipped for every row.
                                Dim iIndex_ID As Integer = -1
                                Dim iIndex_dvRef As Integer = -1
                                Dim iIndex_Amount As Integer = -1
                                Dim iIndex_Amount_Start As Integer = -1
                                Dim iIndex_Amount_End As Integer = -1
                                Dim iIndex_Duration As Integer = -1
                                Dim iIndex_Rate As Integer = -1
                                Dim iIndex_UserCode As Integer = -1
                                Dim iIndex_Direction As Integer = -1

                                Try
                                    iIndex_ID = dbReader.GetOrdinal("ID")
                                Catch
                                End Try

                                Try
                                    iIndex_dvRef = dbReader.GetOrdinal("dvRef")
                                Catch
                                End Try

                                Try
                                    iIndex_Amount = dbReader.GetOrdinal("Amount")
                                Catch
                                End Try

                                Try
                                    iIndex_Amount_Start = dbReader.GetOrdinal("Amount_Start")
                                Catch
                                End Try

                                Try
                                    iIndex_Amount_End = dbReader.GetOrdinal("Amount_End")
                                Catch
                                End Try

                                Try
                                    iIndex_Duration = dbReader.GetOrdinal("Duration")
                                Catch
                                End Try

                                Try
                                    iIndex_Rate = dbReader.GetOrdinal("Rate")
                                Catch
                                End Try

                                Try
                                    iIndex_UserCode = dbReader.GetOrdinal("UserCode")
                                Catch
                                End Try

                                Try
                                    iIndex_Direction = dbReader.GetOrdinal("Direction")
                                Catch
                                End Try

                                Do While dbReader.Read()
                                    ' Each object starts with the Consumed direction. A missing or
                                    ' NULL column leaves whatever value the constructor set, and
                                    ' only present, non-NULL columns overwrite it.
                                    Dim E As New HomeSeerAPI.EnergyAPIModule.EnergyData(HomeSeerAPI.EnergyAPIModule.enumEnergyDirection.Consumed)
                                    If iIndex_ID >= 0 Then
                                        If Not dbReader.IsDBNull(iIndex_ID) Then E.ID = Convert.ToInt32(dbReader.GetValue(iIndex_ID))
                                    End If
                                    If iIndex_dvRef >= 0 Then
                                        If Not dbReader.IsDBNull(iIndex_dvRef) Then E.dvRef = Convert.ToInt32(dbReader.GetValue(iIndex_dvRef))
                                    End If
                                    If iIndex_Amount >= 0 Then
                                        If Not dbReader.IsDBNull(iIndex_Amount) Then E.Amount = Convert.ToDouble(dbReader.GetValue(iIndex_Amount))
                                    End If
                                    If iIndex_Amount_Start >= 0 Then
                                        ' Convert.ToDateTime accepts either a DateTime value from
                                        ' the provider or a date string.
                                        If Not dbReader.IsDBNull(iIndex_Amount_Start) Then E.Amount_Start = Convert.ToDateTime(dbReader.GetValue(iIndex_Amount_Start))
                                    End If
                                    If iIndex_Amount_End >= 0 Then
                                        If Not dbReader.IsDBNull(iIndex_Amount_End) Then E.Amount_End = Convert.ToDateTime(dbReader.GetValue(iIndex_Amount_End))
                                    End If
                                    If iIndex_Duration >= 0 Then
                                        If Not dbReader.IsDBNull(iIndex_Duration) Then E.Duration = Convert.ToInt64(dbReader.GetValue(iIndex_Duration))
                                    End If
                                    If iIndex_Rate >= 0 Then
                                        ' Rate is read as a Double and narrowed to Single, so
                                        ' precision beyond about seven significant digits is lost.
                                        If Not dbReader.IsDBNull(iIndex_Rate) Then E.Rate = CSng(Convert.ToDouble(dbReader.GetValue(iIndex_Rate)))
                                    End If
                                    If iIndex_UserCode >= 0 Then
                                        If Not dbReader.IsDBNull(iIndex_UserCode) Then E.UserCode = Convert.ToInt32(dbReader.GetValue(iIndex_UserCode))
                                    End If
                                    If iIndex_Direction >= 0 Then
                                        ' The stored integer is cast straight to the enum; an
                                        ' integer outside the enum's defined members is not
                                        ' rejected.
                                        If Not dbReader.IsDBNull(iIndex_Direction) Then E.Direction = CType(Convert.ToInt32(dbReader.GetValue(iIndex_Direction)), HomeSeerAPI.EnergyAPIModule.enumEnergyDirection)
                                    End If

                                    EnergyDataList.Add(E)
                                Loop
                            End If
                        End If
                    End Using
                End Using
            Catch ex As Exception
                ' Rows already read are discarded, so a failed read never returns a partly filled
                ' list that looks complete.
                WriteMon("Error", "(1) Failed to retrieve Energy data records (util) : " & ex.Message & ": " & sq1, "", 0, "HomeSeer", 0, True, 0, 0)
                If Not EnergyDataList Is Nothing Then
                    EnergyDataList.Clear()
                End If
                Return EnergyDataList
            Finally
                ' Finally runs even after the Return in Catch, so the connection is always closed
                ' before the lock is released.
                dbConnection.Close()
                dbConnection.Dispose()
            End Try
        End SyncLock
        Return EnergyDataList
    End Function

#End Region


#Region "Save/Update Funtions"

    ''' <summary>
    ''' When Data.ID is positive, the method updates that Graphs row and returns the same ID without
    ''' checking that a row matched. Otherwise it inserts a row and returns MAX(ID). Returns 0 for a
    ''' missing connection or any exception. Name and dvRefs go in as parameters with Nothing stored
    ''' as an empty string; the other fields are concatenated as their string form.
    ''' </summary>
    Public Function SaveGraph(ByVal Data As HomeSeerAPI.EnergyAPIModule.EnergyGraph) As Integer
        Dim SQL As String
        Dim ID As Integer
        Dim dbConnection As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing
        SyncLock DBLock
            dbConnection = GetConnectionADODB(EnergyDatabase.DBOpenMode.ReadWrite)
            If dbConnection Is Nothing Then Return 0
            Try
                ' An ID of 0 or less is what selects the insert path, so new graphs must arrive
                ' with a non-positive ID.
                If Data.ID > 0 Then
                    ID = Data.ID
                    SQL = "UPDATE Graphs SET "
                    SQL &= "[Name]=@Name,"
                    SQL &= "[DefaultGraph]=" & Data.DefaultGraph & ","
                    SQL &= "[IsLocked]=" & Data.IsLocked & ","
                    SQL &= "[IsVisible]=" & Data.IsVisible & ","
                    SQL &= "[MultiLayered]=" & Data.MultiLayered & ","
                    SQL &= "[dvRefs]=@dvRefs "
                    SQL &= "WHERE ID = " & Data.ID

                    command = dbConnection.CreateCommand
                    command.CommandText = SQL
                    command.Parameters.AddWithValue("@Name", If(Data.Name, ""))
                    command.Parameters.AddWithValue("@dvRefs", If(Data.dvRefs, ""))
                    command.ExecuteNonQuery()
                Else
                    SQL = "INSERT INTO Graphs ("
                    SQL &= "[Name],"
                    SQL &= "[DefaultGraph],"
                    SQL &= "[IsLocked],"
                    SQL &= "[IsVisible],"
                    SQL &= "[MultiLayered],"
                    SQL &= "[dvRefs]"
                    SQL &= ") VALUES ("
                    SQL &= "@Name,"
                    SQL &= Data.DefaultGraph & ","
                    SQL &= Data.IsLocked & ","
                    SQL &= Data.IsVisible & ","
                    SQL &= Data.MultiLayered & ","
                    SQL &= "@dvRefs"
                    SQL &= ")"

                    command = dbConnection.CreateCommand
                    command.CommandText = SQL
                    command.Parameters.AddWithValue("@Name", If(Data.Name, ""))
                    command.Parameters.AddWithValue("@dvRefs", If(Data.dvRefs, ""))
                    command.ExecuteNonQuery()
                    ' The insert command is disposed here because the variable is reused for the
                    ' ID query; the Finally block disposes only the last command.
                    command.Dispose()

                    ' The new ID is taken as the table's largest ID on the same connection while
                    ' DBLock is still held, so another insert through these methods cannot land
                    ' between the insert and this read.
                    SQL = "SELECT MAX(ID) as NewID FROM Graphs"
                    command = dbConnection.CreateCommand
                    command.CommandText = SQL
                    reader = command.ExecuteReader
                    ' If no row comes back, ID stays 0, which callers get in the same way as a
                    ' failure.
                    If reader.HasRows Then
                        reader.Read()
                        ID = CInt(reader("NewID"))
                        reader.Close()
                    Else
                        reader.Close()
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "Failed to save Energy Graph : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return 0
            Finally
                command.Dispose()
                dbConnection.Close()
                dbConnection.Dispose()
            End Try
        End SyncLock
        Return ID
    End Function

    ''' <summary>
    ''' Same update-or-insert pattern as SaveGraph, applied to GraphData. The update leaves IsLocked
    ''' and IsVisible unchanged, while the insert sets them. Enum-typed fields are stored as
    ''' integers via CInt.
    ''' </summary>
    Public Function SaveGraphData(ByVal Data As HomeSeerAPI.EnergyAPIModule.EnergyGraphData) As Integer
        Dim SQL As String
        Dim ID As Integer
        Dim dbConnection As SQLiteConnection = Nothing
        Dim command As SQLiteCommand = Nothing
        Dim reader As SQLiteDataReader = Nothing
        SyncLock DBLock
            dbConnection = GetConnectionADODB(EnergyDatabase.DBOpenMode.ReadWrite)
            If dbConnection Is Nothing Then Return 0
            Try
                If Data.ID > 0 Then
                    ID = Data.ID
                    SQL = "UPDATE GraphData SET "
                    SQL &= "[Name]=@Name,"
                    SQL &= "[Type]=" & CInt(Data.Type).ToString & ","
                    SQL &= "[Interval]=" & CInt(Data.Interval).ToString & ","
                    ' The dates are wrapped in quotes using their default string conversion, not
                    ' the invariant yyyy-MM-dd form used by the EnergyData queries above.
                    SQL &= "[StartDate]='" & Data.StartDate & "',"
                    SQL &= "[EndDate]='" & Data.EndDate & "',"
                    SQL &= "[GoBack]=" & Data.GoBack & ", "
                    SQL &= "[gbInterval]=" & CInt(Data.gbInterval).ToString & ","
                    SQL &= "[Timespan]=" & Data.Timespan & ", "
                    SQL &= "[tsInterval]=" & CInt(Data.tsInterval).ToString & ","
                    SQL &= "[FirstOf]=" & Data.FirstOf & ","
                    SQL &= "[DynamicCalc]=" & Data.DynamicCalc & ","
                    SQL &= "[dvRefs]=@dvRefs,"
                    SQL &= "[Width]=" & Data.Width & ","
                    SQL &= "[Height]=" & Data.Height & ","
                    SQL &= "[MobileWidth]=" & Data.MobileWidth & ","
                    SQL &= "[MobileHeight]=" & Data.MobileHeight & ","
                    SQL &= "[DefaultGraph]=" & Data.DefaultGraph & ","
                    ' YAxis is the last SET clause, so it ends with a space rather than a comma
                    ' before the WHERE.
                    SQL &= "[YAxis]=" & Data.YAxis & " "
                    SQL &= "WHERE ID = " & Data.ID

                    command = dbConnection.CreateCommand
                    command.CommandText = SQL
                    command.Parameters.AddWithValue("@Name", If(Data.Name, ""))
                    command.Parameters.AddWithValue("@dvRefs", If(Data.dvRefs, ""))
                    command.ExecuteNonQuery()
                Else
                    SQL = "INSERT INTO GraphData ("
                    SQL &= "[Name],"
                    SQL &= "[Type],"
                    SQL &= "[Interval],"
                    SQL &= "[StartDate],"
                    SQL &= "[EndDate],"
                    SQL &= "[GoBack],"
                    SQL &= "[gbInterval],"
                    SQL &= "[Timespan],"
                    SQL &= "[tsInterval],"
                    SQL &= "[FirstOf],"
                    SQL &= "[DynamicCalc],"
                    SQL &= "[dvRefs],"
                    SQL &= "[Width],"
                    SQL &= "[Height],"
                    SQL &= "[MobileWidth],"
                    SQL &= "[MobileHeight],"
                    SQL &= "[DefaultGraph],"
                    SQL &= "[YAxis],"
                    SQL &= "[IsLocked],"
                    ' IsLocked and IsVisible are written only here on insert; later saves through
                    ' the update branch keep their stored values.
                    SQL &= "[IsVisible]"
                    SQL &= ") VALUES ("
                    SQL &= "@Name,"
                    SQL &= CInt(Data.Type).ToString & ","
                    SQL &= CInt(Data.Interval).ToString & ","
                    SQL &= "'" & Data.StartDate & "',"
                    SQL &= "'" & Data.EndDate & "',"
                    SQL &= Data.GoBack & ","
                    SQL &= CInt(Data.gbInterval).ToString & ","
                    SQL &= Data.Timespan & ","
                    SQL &= CInt(Data.tsInterval).ToString & ","
                    SQL &= Data.FirstOf & ","
                    SQL &= Data.DynamicCalc & ","
                    SQL &= "@dvRefs,"
                    SQL &= Data.Width & ","
                    SQL &= Data.Height & ","
                    SQL &= Data.MobileWidth & ","
                    SQL &= Data.MobileHeight & ","
                    SQL &= Data.DefaultGraph & ","
                    SQL &= Data.YAxis & ","
                    SQL &= Data.IsLocked & ","
                    SQL &= Data.IsVisible
                    SQL &= ")"

                    command = dbConnection.CreateCommand
                    command.CommandText = SQL
                    command.Parameters.AddWithValue("@Name", If(Data.Name, ""))
                    command.Parameters.AddWithValue("@dvRefs", If(Data.dvRefs, ""))
                    command.ExecuteNonQuery()
                    command.Dispose()

                    ' As in SaveGraph, the new row's ID is read as MAX(ID) while the lock is still
                    ' held.
                    SQL = "SELECT MAX(ID) as NewID FROM GraphData"
                    command = dbConnection.CreateCommand
                    command.CommandText = SQL
                    reader = command.ExecuteReader
                    If reader.HasRows Then
                        reader.Read()
                        ID = CInt(reader("NewID"))
                        reader.Close()
                    Else
                        reader.Close()
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "Failed to save Energy GraphData : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return 0
            Finally
                command.Dispose()
                dbConnection.Close()
                dbConnection.Dispose()
            End Try
        End SyncLock
        ' This is the updated row's own ID, the MAX(ID) read after an insert, or 0 if that read
        ' found no row.
        Return ID
    End Function

#End Region


End Class
End Namespace
