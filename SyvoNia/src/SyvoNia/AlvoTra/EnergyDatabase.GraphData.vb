' Builds and reads the chart setup and energy totals kept in the SQLite energy database, and is
' compiled only when NOHSAPI is not defined. SaveDefaultGraphData writes the default GraphData
' data sets first, then the Graphs rows, then LinkedGraphs rows that tie each graph to its data
' sets by the IDs read back after each insert. SetDefaultGraph moves the DefaultGraph flag under
' DBLock. GetGraphStats and GetGraphStat sum Amount and Amount*Rate from EnergyData over calendar
' windows around the current time. Both can narrow the sum to device references cleaned by
' SafeRefList, and both extrapolate the projected stats in a straight line to the end of the
' window.
#If Not NOHSAPI Then
Option Explicit On

Imports System.Data.SQLite
Imports BravoBexAPI
Imports Scheduler
Imports System.Globalization

Namespace SyvoNia.AlvoTra
    Friend Partial Class EnergyDatabase

#If False Then ' second copy of DBLock: the callers use the one in EnergyDatabase.vb
        Private DBLock As Object
#End If

        ''' <summary>
        ''' Creates the default graph data sets and graphs in the Energy database
        ''' </summary>
        Public Sub SaveDefaultGraphData(ByRef aConn As SQLiteConnection)
            Dim SQL, sqlCmd As String
            Dim lsDataValues() As String
            Dim cmd As SQLiteCommand = Nothing
            Dim reader As SQLiteDataReader = Nothing
            ' Holds the new GraphData ID of each data set, indexed like lsDataValues in the first
            ' loop, so the second loop can link graphs to them by position.
            Dim ids(7) As Integer
            Dim linkedIDs() As Integer
            Dim GraphID As Integer = 0
            Dim i, j As Integer

            ' The culture is rebuilt from the current culture name, and its currency symbol goes
            ' into the name of the first graph only; the first data set keeps a literal '$'.
            Dim cs As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
            Dim lCurrencySymbol As String = cs.NumberFormat.CurrencySymbol

            Try
                'create graphData
                sqlCmd = "INSERT INTO GraphData (Name,Type,Interval,StartDate,EndDate,GoBack,gbInterval,Timespan," &
                         "tsInterval,FirstOf,DynamicCalc,dvRefs,Width,Height,MobileWidth,MobileHeight,DefaultGraph,YAxis,IsLocked,IsVisible)" &
                         " VALUES ("

                ' Each entry is the VALUES tail for sqlCmd, matched by position to the twenty
                ' columns listed there. Only entry 0 has DefaultGraph and YAxis set to 1, only
                ' entries 0 and 1 are visible, and GoBack is 1 for the Yesterday and Last ones.
                ReDim lsDataValues(7)
                lsDataValues(0) = "'Today $',1,1,'','',0,2,1,2,1,1,'',950,300,300,200,1,1,1,1);"
                lsDataValues(1) = "'Today',1,1,'','',0,2,1,2,1,1,'',950,300,300,200,1,0,1,1);"
                lsDataValues(2) = "'Yesterday',1,1,'','',1,2,1,2,1,1,'',950,300,300,200,0,0,1,0);"
                lsDataValues(3) = "'This Week',1,2,'','',0,3,1,3,1,1,'',950,300,300,200,0,0,1,0);"
                lsDataValues(4) = "'Last Week',1,2,'','',1,3,1,3,1,1,'',950,300,300,200,0,0,1,0);"
                lsDataValues(5) = "'This Month',1,2,'','',0,4,1,4,1,1,'',950,300,300,200,0,0,1,0);"
                lsDataValues(6) = "'Last Month',1,2,'','',1,4,1,4,1,1,'',950,300,300,200,0,0,1,0);"
                lsDataValues(7) = "'This Year',1,4,'','',0,6,1,6,1,1,'',950,300,300,200,0,0,1,0);"
                ' Inserts the eight data sets one at a time so that each new ID can be read back
                ' before the next insert.
                For i = 0 To lsDataValues.GetUpperBound(0)
                    cmd = aConn.CreateCommand
                    cmd.CommandText = sqlCmd & lsDataValues(i)
                    cmd.ExecuteNonQuery()

                    'Get the id of this dataset
                    SQL = "SELECT MAX(ID) as NewID FROM GraphData"
                    cmd.Dispose()
                    cmd = aConn.CreateCommand
                    cmd.CommandText = SQL
                    ' Reads the highest ID in GraphData and takes it as the row just inserted. If
                    ' no row comes back, ids(i) stays 0.
                    reader = cmd.ExecuteReader()
                    If reader.HasRows Then
                        reader.Read()
                        ids(i) = CInt(reader.Item("NewID"))
                        reader.Close()
                    Else
                        'failed?
                        reader.Close()
                    End If
                    'grab first id for graphID
                    If i = 0 Then GraphID = ids(i)
                    ' The command is disposed on every pass, because a new one is made for each
                    ' statement.
                    cmd.Dispose()
                Next

                'create Graph
                sqlCmd = "INSERT INTO Graphs (Name,DefaultGraph,IsLocked,IsVisible,MultiLayered,dvrefs)" &
                         " VALUES ("
                ' Nine graphs. Their order must match the Select Case below, which picks each
                ' graph's data sets by loop index.
                ReDim lsDataValues(8)
                ' The graph name is joined straight into the SQL text, so the currency symbol ends
                ' up inside the quoted literal.
                lsDataValues(0) = "'Today " & lCurrencySymbol & "',1,1,1,0,'');"
                lsDataValues(1) = "'Today KWH',0,1,1,0,'');"
                lsDataValues(2) = "'Yesterday',0,1,1,0,'');"
                lsDataValues(3) = "'This Week',0,1,1,0,'');"
                lsDataValues(4) = "'This Month',0,1,1,0,'');"
                lsDataValues(5) = "'Today v. Yesterday',0,1,1,1,'');"
                lsDataValues(6) = "'This Week v. Last Week',0,1,1,1,'');"
                lsDataValues(7) = "'This Month v. Last Month',0,1,1,1,'');"
                lsDataValues(8) = "'This Year',0,1,1,0,'');"

                ' For each graph: insert it, read its new ID, then add one LinkedGraphs row for
                ' each data set it shows.
                For i = 0 To lsDataValues.GetUpperBound(0)
                    cmd = aConn.CreateCommand
                    cmd.CommandText = sqlCmd & lsDataValues(i)
                    cmd.ExecuteNonQuery()
                    'Get the id of this dataset
                    SQL = "SELECT MAX(ID) as NewID FROM Graphs"
                    cmd.Dispose()
                    cmd = aConn.CreateCommand
                    cmd.CommandText = SQL
                    reader = cmd.ExecuteReader()
                    If reader.HasRows Then
                        reader.Read()
                        ' GraphID now holds this graph's own ID, which replaces the first data set
                        ' ID it got in the first loop, and it becomes PrimaryID in the links
                        ' below.
                        GraphID = CInt(reader.Item("NewID"))
                        reader.Close()

                        ' Maps each graph to ids() entries: single graphs get one data set, and
                        ' the three "v." graphs (i = 5 to 7) get the current and the previous
                        ' period. For example, i = 6 links ids(3) This Week and ids(4) Last Week.
                        Select Case i
                            Case 0
                                ReDim linkedIDs(0)
                                linkedIDs(0) = ids(0)
                            Case 1
                                ReDim linkedIDs(0)
                                linkedIDs(0) = ids(1)
                            Case 2
                                ReDim linkedIDs(0)
                                linkedIDs(0) = ids(2)
                            Case 3
                                ReDim linkedIDs(0)
                                linkedIDs(0) = ids(3)
                            Case 4
                                ReDim linkedIDs(0)
                                ' The "This Month" graph is at index 4 in the graph list but uses
                                ' data set 5, because data set 4 is Last Week.
                                linkedIDs(0) = ids(5)
                            Case 5
                                ReDim linkedIDs(1)
                                linkedIDs(0) = ids(1)
                                linkedIDs(1) = ids(2)
                            Case 6
                                ReDim linkedIDs(1)
                                linkedIDs(0) = ids(3)
                                linkedIDs(1) = ids(4)
                            Case 7
                                ReDim linkedIDs(1)
                                linkedIDs(0) = ids(5)
                                linkedIDs(1) = ids(6)
                            ' Only i = 8 reaches here, the "This Year" graph, linked to the eighth
                            ' data set ids(7).
                            Case Else
                                ReDim linkedIDs(0)
                                linkedIDs(0) = ids(7)
                        End Select
                        For j = 0 To linkedIDs.GetUpperBound(0)
                            ' One insert for each linked data set, so a "v." graph gets two
                            ' LinkedGraphs rows that share the same PrimaryID.
                            SQL = "INSERT INTO LinkedGraphs (PrimaryID,LinkedID) VALUES (" & GraphID & "," & linkedIDs(j) & ")"
                            cmd.Dispose()
                            cmd = aConn.CreateCommand
                            cmd.CommandText = SQL
                            cmd.ExecuteNonQuery()
                        Next

                    Else
                        'failed?
                        reader.Close()
                    End If
                    cmd.Dispose()
                Next

            Catch ex As Exception
                ' A failure is logged and not rethrown. Rows inserted before the failing statement
                ' stay, and later ones are not written.
                WriteMon("ERROR", "Error in SaveDefaultGraphData:" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
            Finally
                cmd.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Clears DefaultGraph on every graph, then sets it on the row with this ID only when
        ''' SetNewDefault is True. Passing False leaves no graph as default, and an ID with no
        ''' matching row does the same.
        ''' </summary>
        Public Sub SetDefaultGraph(ID As Integer, Optional SetNewDefault As Boolean = True)
            Dim SQL As String
            Dim aConn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing

            ' Holds DBLock for the whole connect, update and close, so other callers that take the
            ' same lock cannot touch the table in between.
            SyncLock DBLock

                Try
                    aConn = GetConnectionADODB(DBOpenMode.ReadWrite)

                    ' The clear runs first so that, after the second update, at most the one
                    ' requested row has the flag.
                    SQL = "UPDATE Graphs SET DefaultGraph = 0"
                    cmd = aConn.CreateCommand
                    cmd.CommandText = SQL
                    cmd.ExecuteNonQuery()

                    If SetNewDefault Then
                        SQL = "UPDATE Graphs SET DefaultGraph = 1 WHERE ID = " & ID
                        cmd.Dispose()
                        cmd = aConn.CreateCommand
                        cmd.CommandText = SQL
                        cmd.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    WriteMon("ERROR", "Error in SetDefaultGraphData:" & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                Finally
                    ' Each object is disposed only if it was created, because the connection or
                    ' command may be missing when an earlier step threw.
                    If cmd IsNot Nothing Then cmd.Dispose()
                    If aConn IsNot Nothing Then
                        aConn.Close()
                        aConn.Dispose()
                    End If
                End Try

            End SyncLock
        End Sub


        ''' <summary>
        ''' Builds one UNION ALL query with a SELECT per requested stat and runs it in a single
        ''' round trip. Each result row, in order, fills the next row of a 5 by 2 text array: usage
        ''' in column 0 and cost in column 1. Callers therefore read the results by position in
        ''' stats.
        ''' </summary>
        Public Function GetGraphStats(ByVal stats As List(Of eGraphStat), Optional ByVal dvRefs As String = "", Optional ByVal Month As Integer = 1) As String(,)
            Dim aConn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            Dim reader As SQLiteDataReader = Nothing
            Dim sSQL As String
            ' Rows 0 to 4 give room for five stats. The Double and Single values are stored as
            ' text through implicit conversion in the current culture.
            Dim lStats(4, 1) As String
            Dim sCurrDate As New Date
            Dim sStartDate As Date
            Dim lAmount As Double
            Dim lCost As Single
            Dim lRateTicks As Single = 0
            Dim lRateCost As Single = 0
            Dim lDuration As Integer = 0
            Dim lElapsed As Integer = 0
            Dim st As eGraphStat
            Dim iCount As Integer = 0

            ' The short date and long time patterns format the StartDate and EndDate columns. The
            ' projection branch later parses them back with CDate in the same culture.
            Dim cs As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
            Dim lyyyy As String = cs.DateTimeFormat.ShortDatePattern
            Dim lHHMM As String = cs.DateTimeFormat.LongTimePattern

            Try
                aConn = GetConnectionADODB(DBOpenMode.Read)

                ' With no connection, the method returns Nothing instead of an array.
                If aConn Is Nothing Then Return Nothing

                sSQL = ""
                Dim lCurrDate As Date = Now

                sCurrDate = lCurrDate
                ' Cuts the time back to the top of the hour by removing seconds, then minutes. For
                ' example, 14:37:25 becomes 14:00:00, and every window below is built from that.
                sCurrDate = DateAdd(DateInterval.Second, -(sCurrDate.Second), sCurrDate)
                sCurrDate = DateAdd(DateInterval.Minute, -(sCurrDate.Minute), sCurrDate)
                Dim lEndDate As Date

                ' Each stat appends one SELECT and a trailing "UNION ALL ". The last one is cut
                ' off after the loop.
                For Each st In stats

                    sStartDate = sCurrDate
                    Select Case st
                        Case eGraphStat.LastHour
                            ' Gives the previous full clock hour. At 14:37 the window is 13:00:00
                            ' to 13:59:59.
                            lEndDate = DateAdd(DateInterval.Second, -1, sStartDate)
                            sStartDate = DateAdd(DateInterval.Hour, -1, sStartDate)
                        Case eGraphStat.Today, eGraphStat.ProjectedDay
                            ' Going back by the hour count reaches midnight. The end is one second
                            ' before the next midnight, so 00:00:00 to 23:59:59 today.
                            sStartDate = DateAdd(DateInterval.Hour, -sStartDate.Hour, sStartDate)

                            'lEnd is last second of the day
                            lEndDate = DateAdd(DateInterval.Day, 1, sStartDate)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)

                        Case eGraphStat.Yesterday
                            sStartDate = DateAdd(DateInterval.Hour, -sStartDate.Hour, sStartDate)
                            sStartDate = DateAdd(DateInterval.Day, -1, sStartDate)

                            'lEnd is last second of the day
                            lEndDate = DateAdd(DateInterval.Day, 1, sStartDate)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)


                        Case eGraphStat.ThisMonth, eGraphStat.ProjectedMonth
                            sStartDate = DateAdd(DateInterval.Hour, -sStartDate.Hour, sStartDate)
                            ' Steps back to day 1 at midnight, then ends one second before the
                            ' first of the next month. On 17 March this gives 1 March 00:00:00 to
                            ' 31 March 23:59:59.
                            sStartDate = DateAdd(DateInterval.Day, -(sStartDate.Day - 1), sStartDate)

                            lEndDate = DateAdd(DateInterval.Month, 1, sStartDate)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)

                        Case eGraphStat.LastMonth
                            sStartDate = DateAdd(DateInterval.Hour, -sStartDate.Hour, sStartDate)
                            sStartDate = DateAdd(DateInterval.Day, -(sStartDate.Day - 1), sStartDate)
                            ' The month window is moved back by one month; its end is still found
                            ' by adding a month and subtracting one second.
                            sStartDate = DateAdd(DateInterval.Month, -1, sStartDate)

                            lEndDate = DateAdd(DateInterval.Month, 1, sStartDate)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)


                        Case eGraphStat.ThisYear
                            sStartDate = DateAdd(DateInterval.Hour, -sStartDate.Hour, sStartDate)
                            sStartDate = DateAdd(DateInterval.Day, -(sStartDate.Day - 1), sStartDate)
                            ' Goes back to 1 January at midnight; the end is 31 December 23:59:59
                            ' of the same year.
                            sStartDate = DateAdd(DateInterval.Month, -(sStartDate.Month - 1), sStartDate)

                            lEndDate = DateAdd(DateInterval.Year, 1, sStartDate)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)

                    End Select

                    ' This fixed yyyy-MM-dd HH:mm:ss form sorts the same way as text and in time,
                    ' so the string comparisons in the WHERE clause select the right range.
                    Dim sSD As String = sStartDate.ToString("yyyy-MM-dd HH:mm:ss")
                    Dim sED As String = lEndDate.ToString("yyyy-MM-dd HH:mm:ss")

                    ' A row counts only if its whole Amount_Start to Amount_End span lies inside
                    ' the window. The stat number is returned so that each result row can be
                    ' matched back to its stat.
                    sSQL &= "SELECT " & st.ToInt & " as stat, '" & sStartDate.ToString(lyyyy & " " & lHHMM) & "' as StartDate, '" & lEndDate.ToString(lyyyy & " " & lHHMM) & "' as EndDate, Sum(Amount) as Usage, Sum(Amount * Rate) as Cost " &
                            "FROM EnergyData WHERE " &
                                "Amount_Start >= '" & sSD & "' AND " &
                                "Amount_End <= '" & sED & "' "
                    ' Device references are limited to whole numbers by SafeRefList before they
                    ' are joined into the IN list.
                    If dvRefs <> "" Then
                        sSQL &= "AND dvRef IN (" & SafeRefList(dvRefs) & ") "
                    End If
                    sSQL &= "UNION ALL "

                Next

                ' Removes the final "UNION ALL ", which is exactly 10 characters long. An empty
                ' stats list makes this Substring throw; the outer Catch then logs the error and
                ' returns zeros in row 0.
                sSQL = sSQL.Substring(0, sSQL.Length - 10)

                cmd = aConn.CreateCommand
                cmd.CommandText = sSQL
                reader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read
                        ' Sum gives NULL when no rows match, and that NULL is turned into 0 here
                        ' before the conversion.
                        lAmount = CDbl(IIf(IsDBNull(reader.Item("Usage")), 0, reader.Item("Usage")))
                        lCost = CSng(IIf(IsDBNull(reader.Item("Cost")), 0, reader.Item("Cost")))

                        ' Projected stats are scaled from the usage so far. All other stats are
                        ' only rounded to 0.1 kWh and 0.01 cost.
                        Select Case reader.Item("stat")

                            Case eGraphStat.ProjectedDay, eGraphStat.ProjectedMonth

                                Try
                                    ' Minutes from the window start to now give the rate so far,
                                    ' and whole minutes from now to the window end give the time
                                    ' still left. Example: at 14:30 with 8.7 used since midnight,
                                    ' the rate is 8.7/870 = 0.01 per minute, 569 minutes remain,
                                    ' so the result is 8.7 + 5.69 = 14.39, rounded to 14.4.
                                    lDuration = CInt(DateAndTime.DateDiff(DateInterval.Minute, CDate(reader("StartDate")), lCurrDate))
                                    If lDuration > 0 Then
                                        lRateTicks = CSng(lAmount / lDuration)
                                        lRateCost = lCost / lDuration

                                        lElapsed = CInt(DateAndTime.DateDiff(DateInterval.Minute, lCurrDate, CDate(reader("EndDate"))))
                                        lAmount = Math.Round(lAmount + CDbl(lRateTicks * lElapsed), 1)
                                        lCost = CSng(Math.Round(CDbl(lCost + lRateCost * lElapsed), 2))
                                    Else
                                        ' When no time has passed since the window start, there is
                                        ' no rate to project, so both values are set to zero.
                                        lAmount = 0
                                        lCost = 0
                                    End If
                                Catch ex As Exception
                                    WriteMon("Error", "Failed to process Energy GraphData Stat : " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                    lAmount = 0
                                    lCost = 0
                                End Try

                            Case Else

                                Try
                                    lAmount = Math.Round(lAmount, 1)
                                    lCost = CSng(Math.Round(lCost, 2))
                                Catch ex As Exception
                                    Dim msg As String = ex.Message
                                    lAmount = 0
                                    lCost = 0
                                End Try

                        End Select

                        ' A stat whose conversion failed still takes up a row, filled with zeros,
                        ' so the positions of the later stats do not move.
                        lStats(iCount, 0) = lAmount
                        lStats(iCount, 1) = lCost

                        iCount += 1
                    End While

                    reader.Close()
                Else
                    ' With no result rows, only row 0 is set. The other rows stay Nothing.
                    lStats(0, 0) = 0
                    lStats(0, 1) = 0
                    reader.Close()
                End If

            Catch ex As Exception
                ' Any failure in building or running the query is logged and returns the array
                ' with row 0 set to zero.
                WriteMon("Error", "Failed to retrieve Energy GraphData Stat : " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                lStats(0, 0) = 0
                lStats(0, 1) = 0
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                If aConn IsNot Nothing Then
                    aConn.Close()
                    aConn.Dispose()
                End If
            End Try

            ' The connection has already been closed in Finally, so the caller receives only the
            ' array.
            Return lStats

        End Function


        ''' <summary>
        ''' Computes a Statistic for a odd GraphTypes
        ''' </summary>
        Public Function GetGraphStat(stat As eGraphStat, Optional ByVal dvRefs As String = "", Optional ByVal Month As Integer = 1) As SortedList(Of Double, Single)

            Dim aConn As SQLiteConnection = Nothing
            Dim cmd As SQLiteCommand = Nothing
            Dim reader As SQLiteDataReader = Nothing
            Dim sSQL As String
            ' The results are keyed by usage amount with the cost as value. The aggregate query
            ' returns one row, so one entry is added.
            Dim lStats As New SortedList(Of Double, Single)
            Dim lAmount As Double
            Dim lCost As Single
            Dim lRateTicks As Single = 0
            Dim lRateCost As Single = 0
            Dim lDuration As Integer = 0
            Dim lElapsed As Integer = 0

            Dim lCurrDate As Date = Now
            Dim lyyyy As String = lCurrDate.ToString("yyyy")
            Dim sStart As Date
            Dim sSD, sED As String

            Dim cs As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)

            Dim lyyyyMM_dd As String = cs.DateTimeFormat.ShortDatePattern
            Dim lHHMM As String = cs.DateTimeFormat.LongTimePattern

            ' The whole query runs under DBLock. The Return statements inside the block release
            ' the lock as they leave it.
            SyncLock DBLock
                aConn = GetConnectionADODB(DBOpenMode.Read)

                ' This check runs before the Try, so a missing connection returns Nothing and the
                ' Finally block is never reached.
                If aConn Is Nothing Then Return Nothing

                Try

                    Dim lEndDate As Date


                    Select Case stat
                        Case eGraphStat.LastHour
                            lCurrDate = Now
                            ' Formatting to the short date and long time pattern and then parsing
                            ' back drops the sub-second part of Now. The window is the 60 minutes
                            ' that end at this moment.
                            sStart = CDate(lCurrDate.ToString(lyyyyMM_dd & " " & lHHMM))
                            lEndDate = sStart
                            sStart = DateAdd(DateInterval.Minute, -60, sStart)
                        Case eGraphStat.Today, eGraphStat.ProjectedDay
                            lCurrDate = Now
                            ' Parsing only the date part gives today at midnight. The end is the
                            ' last second of the day.
                            sStart = CDate(lCurrDate.ToString(lyyyyMM_dd))
                            lEndDate = DateAdd(DateInterval.Day, 1, sStart)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)
                        Case eGraphStat.Yesterday
                            lCurrDate = Now
                            sStart = CDate(lCurrDate.ToString(lyyyyMM_dd))
                            ' The same midnight is moved back one day, giving yesterday from
                            ' 00:00:00 to 23:59:59.
                            sStart = DateAdd(DateInterval.Day, -1, sStart)
                            lEndDate = DateAdd(DateInterval.Day, 1, sStart)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)
                        Case eGraphStat.ThisMonth, eGraphStat.ProjectedMonth
                            sStart = Now
                            sStart = DateAdd(DateInterval.Day, -sStart.Day, sStart)
                            lEndDate = DateAdd(DateInterval.Month, 1, sStart)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)
                        Case eGraphStat.LastMonth
                            sStart = Now
                            sStart = DateAdd(DateInterval.Day, -sStart.Day, sStart)
                            sStart = DateAdd(DateInterval.Month, -1, sStart)
                            lEndDate = DateAdd(DateInterval.Month, 1, sStart)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)
                        Case eGraphStat.ThisYear
                            sStart = Now
                            sStart = DateAdd(DateInterval.Month, -sStart.Month, sStart)
                            sStart = DateAdd(DateInterval.Day, -sStart.Day, sStart)
                            lEndDate = DateAdd(DateInterval.Year, 1, sStart)
                            lEndDate = DateAdd(DateInterval.Second, -1, lEndDate)
                    End Select

                    ' Uses the same text form as GetGraphStats, so the bounds compare correctly
                    ' against Amount_Start and Amount_End.
                    sSD = sStart.ToString("yyyy-MM-dd HH:mm:ss")
                    sED = lEndDate.ToString("yyyy-MM-dd HH:mm:ss")

                    ' One aggregate row, with the same window rule: a row counts only if its whole
                    ' span lies inside the window.
                    sSQL = "SELECT Sum(Amount) as Usage, Sum(Amount * Rate) as Cost " &
                        "FROM EnergyData WHERE " &
                        "Amount_Start >= '" & sSD & "' AND " &
                        "Amount_End <= '" & sED & "'"
                    If dvRefs <> "" Then
                        sSQL &= " AND dvRef IN (" & SafeRefList(dvRefs) & ")"
                    End If


                    cmd = aConn.CreateCommand
                    cmd.CommandText = sSQL
                    reader = cmd.ExecuteReader()


                    If reader.HasRows Then
                        While reader.Read
                            Select Case stat
                                Case eGraphStat.ProjectedDay, eGraphStat.ProjectedMonth

                                    Try
                                        ' The projection here works in seconds, not minutes. At
                                        ' 12:00:00 with 6 used since midnight, the rate is
                                        ' 6/43200, and 43199 seconds remain until 23:59:59, so the
                                        ' result is about 12.0.
                                        lDuration = CInt(DateAndTime.DateDiff(DateInterval.Second, sStart, Date.Now))
                                        Try
                                            ' A NULL sum or a zero duration makes this division
                                            ' throw. The empty Catch then leaves the rate at 0.
                                            lRateTicks = CSng(reader("Usage") / lDuration)
                                        Catch

                                        End Try
                                        Try
                                            lRateCost = CSng(reader("Cost") / lDuration)
                                        Catch

                                        End Try
                                        lElapsed = CInt(DateAndTime.DateDiff(DateInterval.Second, Date.Now, lEndDate))
                                        Try
                                            ' If the sums are NULL, the rounding throws and the
                                            ' empty Catch keeps lAmount and lCost at 0.
                                            lAmount = CDbl(System.Math.Round(reader("Usage") + (lRateTicks * lElapsed), 1))
                                            lCost = CSng(System.Math.Round(reader("Cost") + (lRateCost * lElapsed), 2))
                                        Catch

                                        End Try
                                    Catch ex As Exception
                                        WriteMon("Error", "Failed to process Energy GraphData Stat : " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)
                                        lAmount = 0
                                        lCost = 0
                                    End Try
                                Case Else
                                    Try
                                        ' A NULL sum throws here, and the empty Catch leaves the
                                        ' zeros from the declarations, so a window with no data
                                        ' returns 0 and 0.
                                        lAmount = CDbl(System.Math.Round(reader("Usage"), 1))
                                        lCost = CSng(System.Math.Round(reader("Cost"), 2))
                                    Catch
                                    End Try
                            End Select

                            ' SortedList.Add throws on a duplicate key. That cannot happen here,
                            ' because the query gives one row per call.
                            lStats.Add(lAmount, lCost)
                        End While
                        reader.Close()
                    Else

                        ' With no rows, the list still returns a single zero entry, so callers
                        ' always get at least one pair.
                        lStats.Add(0, 0)

                        reader.Close()
                    End If
                Catch ex As Exception

                    WriteMon("Error", "Failed to retrieve Energy GraphData Stat : " & ex.Message, "", 0, "BravoBex", 0, True, 0, 0)

                    ' On failure, a zero pair is added after logging so that the caller still
                    ' receives a non-empty list.
                    lStats.Add(0, 0)
                Finally
                    ' Reaching this block means aConn was opened, because a missing connection
                    ' returns before the Try.
                    cmd.Dispose()
                    aConn.Close()
                    aConn.Dispose()
                End Try

                Return lStats
            End SyncLock
        End Function

        ''' <summary>
        ''' Keeps only the whole numbers of a comma separated list of device references
        ''' </summary>
        Private Shared Function SafeRefList(ByVal dvRefs As String) As String
            ' Splits on commas, trims each piece and keeps only the pieces that parse as Integer.
            ' Each one is written back from the parsed value, so " 007, x ,12" becomes "7,12".
            Dim lRefs As New List(Of String)
            For Each sRef As String In dvRefs.Split(","c)
                Dim lRef As Integer
                If Integer.TryParse(sRef.Trim, lRef) Then lRefs.Add(lRef.ToString)
            Next
            ' If nothing parses, an empty string comes back, so the caller's IN list is then
            ' empty.
            Return String.Join(",", lRefs)
        End Function

    End Class
End Namespace
#End If
