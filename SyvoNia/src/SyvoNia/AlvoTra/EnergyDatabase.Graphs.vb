' Reads and writes energy graph definitions, their data series and the links between them in a
' SQLite database, and looks up energy device references. Graphs rows are primary graphs,
' GraphData rows are series, and LinkedGraphs pairs a PrimaryID graph with LinkedID series;
' SaveGraphLinks keeps the graph's MultiLayered flag in step with its link count. Every method
' holds DBLock for its whole run, opens a fresh connection from GetConnectionADODB in read or
' read-write mode, runs SQL built by string concatenation, and closes and disposes the command and
' connection in Finally. Errors are logged through WriteMon rather than thrown, so callers get
' Nothing, False, zero or a partly filled result.
Imports System.Data.SQLite

Namespace SyvoNia.AlvoTra
Partial Class EnergyDatabase

#Region "Graphs"

    ''' <summary>
    ''' Loads one graph row into a new energy graph object. A negative ID selects the row flagged
    ''' DefaultGraph = 1, so GetGraph(-1) returns the default graph while GetGraph(0) looks up ID 0.
    ''' Returns Nothing when no connection is available, when no row matches, or when reading fails
    ''' before the object is created.
    ''' </summary>
    Public Function GetGraph(ByVal ID As Integer) As HomeSeerAPI.EnergyAPIModule.EnergyGraph
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim sSql As String
        Dim EG As HomeSeerAPI.EnergyAPIModule.EnergyGraph = Nothing

        SyncLock DBLock

            conn = GetConnectionADODB(DBOpenMode.Read)
            ' Returning inside SyncLock still releases DBLock; a missing connection is reported
            ' only as Nothing.
            If conn Is Nothing Then Return Nothing

            Try

                If ID < 0 Then
                    sSql = "SELECT * FROM Graphs WHERE DefaultGraph = 1"
                Else
                    sSql = "SELECT * FROM Graphs WHERE ID=" & ID
                End If

                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                dr = cmd.ExecuteReader
                ' Only the first row is read, so if several rows carry DefaultGraph = 1, the one
                ' returned depends on the order the database yields them.
                If dr.HasRows Then
                    dr.Read()
                    EG = New HomeSeerAPI.EnergyAPIModule.EnergyGraph
                    ' Columns are converted late-bound, so a NULL in any column throws and the
                    ' Catch logs it. EG is then left partly filled and is still returned.
                    EG.ID = dr("ID")
                    EG.Name = dr("Name")
                    EG.DefaultGraph = dr("DefaultGraph")
                    EG.IsLocked = dr("IsLocked")
                    EG.IsVisible = dr("IsVisible")
                    EG.MultiLayered = dr("MultiLayered")
                    EG.dvRefs = dr("dvRefs")
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy Graph : " & ex.Message)
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock
        Return EG

    End Function

    ''' <summary>
    ''' Loads one data-series row. The test here is ID &gt;= 0 rather than ID &lt; 0, which gives
    ''' the same split: negative IDs fetch the DefaultGraph = 1 row, and zero and above fetch that
    ''' ID.
    ''' </summary>
    Public Function GetGraphData(ByVal ID As Integer) As HomeSeerAPI.EnergyAPIModule.EnergyGraphData
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim sSql As String
        Dim EG As HomeSeerAPI.EnergyAPIModule.EnergyGraphData = Nothing
        Dim DateCheck As String = ""

        SyncLock DBLock

            conn = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then Return Nothing

            Try

                If ID >= 0 Then
                    sSql = "SELECT * FROM GraphData WHERE ID=" & ID
                Else
                    sSql = "SELECT * FROM GraphData WHERE DefaultGraph = 1"
                End If

                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    dr.Read()
                    EG = New HomeSeerAPI.EnergyAPIModule.EnergyGraphData
                    EG.ID = dr("ID")
                    EG.Name = dr("Name")
                    EG.Type = dr("Type")
                    EG.Interval = dr("Interval")

                    ' Columns 4 and 5 are read by position. This depends on the fifth and sixth
                    ' columns of SELECT * being the start and end dates stored as yyyy-MM-dd
                    ' HH:mm:ss text. ParseExact with the invariant culture rejects any other
                    ' layout, and the exception lands in the Catch with the later fields unset.
                    DateCheck = dr.GetString(4).ToString
                    ' A blank stored date leaves StartDate unassigned instead of failing to parse;
                    ' EndDate below follows the same rule.
                    If Not DateCheck = "" Then EG.StartDate = Date.ParseExact(DateCheck, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

                    DateCheck = dr.GetString(5).ToString
                    If Not DateCheck = "" Then EG.EndDate = Date.ParseExact(DateCheck, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

                    EG.GoBack = dr("GoBack")
                    EG.gbInterval = dr("gbInterval")
                    EG.Timespan = dr("Timespan")
                    EG.tsInterval = dr("tsInterval")
                    EG.FirstOf = dr("FirstOf")
                    EG.DynamicCalc = dr("DynamicCalc")
                    EG.dvRefs = dr("dvRefs")
                    EG.Width = dr("Width")
                    EG.Height = dr("Height")
                    EG.MobileWidth = dr("MobileWidth")
                    EG.MobileHeight = dr("MobileHeight")
                    EG.DefaultGraph = dr("DefaultGraph")
                    EG.YAxis = dr("YAxis")
                    EG.IsLocked = dr("IsLocked")
                    EG.IsVisible = dr("IsVisible")
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy GraphData : " & ex.Message)
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock

        Return EG

    End Function

    ''' <summary>
    ''' Replaces the whole set of series linked to graph ID with the IDs in Col. Existing
    ''' LinkedGraphs rows for that PrimaryID are deleted first, one row is inserted per entry, and
    ''' the graph's MultiLayered flag is then set from the count. Returns True on success, and False
    ''' if no connection opens or any statement fails.
    ''' </summary>
    Public Function SaveGraphLinks(ByVal ID As Integer, ByVal Col As List(Of Integer)) As Boolean
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim sSql As String
        Dim I As Integer
        Dim bReturn As Boolean = True

        SyncLock DBLock

            conn = GetConnectionADODB(DBOpenMode.ReadWrite)
            If conn Is Nothing Then Return False

            Try
                ' Deleting first means repeating a call with the same list gives the same rows,
                ' and an empty Col clears every link for the graph.
                sSql = "DELETE FROM LinkedGraphs WHERE PrimaryID=" & ID
                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                ' Each entry, including repeats, is sent as its own INSERT.
                For Each I In Col
                    sSql = "INSERT INTO LinkedGraphs(PrimaryID,LinkedID) VALUES (" & ID & "," & I & ")"
                    ' The previous command is disposed before the next is created, so only one
                    ' command is alive at a time and the Finally disposes the last one.
                    cmd.Dispose()
                    cmd = conn.CreateCommand
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                Next

                ' Example: Col {5, 7} sets MultiLayered = 1, while {5} or an empty list sets it to
                ' 0.
                If Col.Count > 1 Then
                    sSql = "UPDATE Graphs SET MultiLayered = 1 WHERE ID=" & ID
                Else
                    sSql = "UPDATE Graphs SET MultiLayered = 0 WHERE ID=" & ID
                End If

                ' No transaction wraps these statements, so a failure part way leaves the earlier
                ' deletes and inserts in place while the method returns False.
                cmd.Dispose()
                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                WriteMon("Error", "Failed to Update Energy LinkedGraphs : " & ex.Message)
                bReturn = False
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock

        Return bReturn

    End Function

    ''' <summary>
    ''' Removes a graph row and the LinkedGraphs rows where it is the primary; the linked GraphData
    ''' rows are left untouched. An ID that does not exist still returns True, because a DELETE that
    ''' affects zero rows is not an error.
    ''' </summary>
    Public Function DeleteGraph(ByVal ID As Integer) As Boolean
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim sSql As String
        Dim bReturn As Boolean = True

        SyncLock DBLock

            conn = GetConnectionADODB(DBOpenMode.ReadWrite)
            If conn Is Nothing Then Return False

            Try

                sSql = "DELETE FROM Graphs WHERE ID=" & ID
                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                ' Links are removed after the graph row, so if this second statement fails, the
                ' graph is already gone and False is returned.
                sSql = "DELETE FROM LinkedGraphs WHERE PrimaryID=" & ID
                cmd.Dispose()
                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                WriteMon("Error", "Failed to delete Energy Graphs : " & ex.Message)
                bReturn = False
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock
        Return bReturn

    End Function

    ''' <summary>
    ''' Removes a data series and every link that names it as LinkedID, so graphs that layered it
    ''' lose that layer. Their MultiLayered flag is not recalculated here.
    ''' </summary>
    Public Function DeleteGraphData(ByVal ID As Integer) As Boolean
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim sSql As String
        Dim bReturn As Boolean = True
        SyncLock DBLock

            conn = GetConnectionADODB(DBOpenMode.ReadWrite)
            If conn Is Nothing Then Return False

            Try
                sSql = "DELETE FROM GraphData WHERE ID=" & ID
                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                sSql = "DELETE FROM LinkedGraphs WHERE LinkedID=" & ID
                cmd.Dispose()
                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

            Catch ex As Exception
                WriteMon("Error", "Failed to delete Energy GraphData : " & ex.Message)
                bReturn = False
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try
        End SyncLock
        Return bReturn
    End Function

    ''' <summary>
    ''' Lists graph IDs with their names, only the visible ones unless IncludeHidden is True. The
    ''' SortedList keys entries by ID, so callers see ascending ID order whatever the ORDER BY
    ''' clause says. Returns Nothing if no connection opens, and an empty or partly filled list if
    ''' the query fails.
    ''' </summary>
    Public Function GetGraphIDs(Optional ByVal IncludeHidden As Boolean = False) As SortedList(Of Integer, String)
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim sSql As String
        Dim Col As New SortedList(Of Integer, String)

        SyncLock DBLock
            conn = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then Return Nothing

            Try

                sSql = "SELECT Name, ID FROM Graphs "
                ' The trailing space in each fragment keeps the clauses apart when they are
                ' concatenated.
                If Not IncludeHidden Then sSql &= "WHERE IsVisible=1 "
                sSql &= "ORDER BY DefaultGraph DESC, ID"

                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    Do While dr.Read()
                        ' Add throws on a repeated key, which would end the loop in the Catch with
                        ' the entries read so far.
                        Col.Add(dr("ID"), dr("Name"))
                    Loop
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy Graph IDs : " & ex.Message)
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock

        'returns a sortedlist of graphs 
        Return Col

    End Function

    ''' <summary>
    ''' Gives the same listing as GetGraphIDs but over the GraphData table. A call with no argument
    ''' or a Boolean resolves to this overload, while an Integer argument resolves to the link
    ''' lookup below.
    ''' </summary>
    Public Function GetGraphDataIDs(Optional ByVal IncludeHidden As Boolean = False) As SortedList(Of Integer, String)
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim sSql As String
        Dim Col As New SortedList(Of Integer, String)

        SyncLock DBLock
            conn = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then Return Nothing

            Try

                sSql = "SELECT Name, ID FROM GraphData "
                If Not IncludeHidden Then sSql &= "WHERE IsVisible=1 "
                sSql &= "ORDER BY DefaultGraph DESC, ID"

                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    Do While dr.Read()
                        Col.Add(dr("ID"), dr("Name"))
                    Loop
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy GraphData IDs : " & ex.Message)
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock

        'returns a sortedlist of graphdatas 
        Return Col

    End Function

    ''' <summary>
    ''' Returns the LinkedID values stored for primary graph ID, which are the series SaveGraphLinks
    ''' wrote for that graph, in reader order. An unknown ID gives an empty list, and a missing
    ''' connection gives Nothing.
    ''' </summary>
    Public Function GetGraphDataIDs(ByVal ID As Integer) As List(Of Integer)
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim sSql As String
        Dim Col As New List(Of Integer)

        SyncLock DBLock
            conn = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then Return Nothing

            Try

                sSql = "SELECT LinkedID FROM LinkedGraphs WHERE PrimaryID=" & ID
                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    Do While dr.Read()
                        Col.Add(dr("LinkedID"))
                    Loop
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy GraphData IDs : " & ex.Message)
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock

        Return Col

    End Function

#End Region

#Region "EnergyRefs"

    ''' <summary>
    ''' Counts distinct device references in EnergyData whose Amount_Start is after StartDate and
    ''' whose Amount_End is before EndDate, with both bounds exclusive. Because the return type is
    ''' Integer, Return Nothing on a missing connection yields 0, the same value as an empty range
    ''' or a failure.
    ''' </summary>
    Public Function GetEnergyRefs(ByVal StartDate As String, ByVal EndDate As String) As Integer
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim sSql As String
        Dim iCount As Integer = 0

        SyncLock DBLock

            conn = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then Return Nothing

            Try

                sSql = "SELECT Count(DISTINCT(dvref)) as Total FROM EnergyData "
                ' CDate parses the inputs with the current culture, and each is then rewritten in
                ' invariant yyyy-MM-dd HH:mm:ss so the text comparison lines up with timestamps
                ' held in that sortable layout. An input that cannot be parsed throws here, and
                ' the count stays 0.
                sSql &= "where Amount_Start > '" & CDate(StartDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND Amount_End < '" & CDate(EndDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    ' An aggregate without GROUP BY returns exactly one row, so this loop runs
                    ' once.
                    Do While dr.Read()
                        iCount = dr("Total")
                    Loop
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy Data in GetEnergyRefs : " & ex.Message)
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock

        Return iCount

    End Function
    ''' <summary>
    ''' Lists device references from Energy with a display name built as Location-Location2-name.
    ''' With GetParentRefs the rows are limited to EnergyType 98. Otherwise the inner join keeps
    ''' only devices that have at least one EnergyData row, and DISTINCT collapses the repeats that
    ''' the join produces.
    ''' </summary>
    Public Function GetEnergyRefs(Optional ByVal GetParentRefs As Boolean = False) As SortedList(Of Integer, String)
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim sSql As String
        Dim Col As New SortedList(Of Integer, String)

        SyncLock DBLock
            conn = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then Return Nothing

            Try

                ' In SQLite, || yields NULL when any operand is NULL, so a device missing one of
                ' the three name parts gets a NULL FullName.
                sSql = "SELECT DISTINCT Energy.dvRef, Location || '-' || Location2 || '-' || name AS FullName FROM Energy "
                If GetParentRefs Then
                    sSql &= "WHERE EnergyType = " & 98
                Else
                    sSql &= "INNER JOIN [EnergyData] ON Energy.dvRef = EnergyData.dvRef "
                End If

                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    Do While dr.Read()
                        ' A dvRef that appears with two different FullName values would make Add
                        ' throw on the repeated key, ending the loop in the Catch with the entries
                        ' read so far.
                        Col.Add(dr("dvRef"), dr("FullName"))
                    Loop
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                WriteMon("Error", "Failed to retrieve Energy Data in GetEnergyRefs : " & ex.Message)
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock

        'returns a sortedlist
        Return Col

    End Function

    ''' <summary>
    ''' Takes a comma-separated list of parent references and returns those devices plus every
    ''' device whose ParentRef is in the list. Results are keyed by dvRef and use the same FullName
    ''' format as the overload above.
    ''' </summary>
    Public Function GetEnergyRefs(ByVal ParentRefs As String) As SortedList(Of Integer, String)
        Dim conn As SQLiteConnection = Nothing
        Dim cmd As SQLiteCommand = Nothing
        Dim dr As SQLiteDataReader = Nothing
        Dim sSql As String = ""
        Dim Col As New SortedList(Of Integer, String)

        SyncLock DBLock
            conn = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then Return Nothing

            Try

                ' only whole-number refs go into the IN lists
                Dim SafeRefs As New List(Of String)
                ' Example: " 12, x,34 " keeps 12 and 34, giving the list 12,34. Nothing, or text
                ' with no integers, gives an empty list, which SQLite's IN () treats as matching
                ' no rows.
                If ParentRefs IsNot Nothing Then
                    For Each sRef As String In ParentRefs.Split(","c)
                        Dim iRef As Integer
                        If Integer.TryParse(sRef.Trim, iRef) Then SafeRefs.Add(iRef.ToString)
                    Next
                End If
                Dim sRefs As String = String.Join(",", SafeRefs)

                sSql = "SELECT DISTINCT Energy.dvRef, Location || '-' || Location2 || '-' || name AS FullName FROM Energy "
                sSql &= "WHERE (ParentRef IN (" & sRefs & ")) OR (dvRef IN (" & sRefs & "))"

                cmd = conn.CreateCommand
                cmd.CommandText = sSql
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    Do While dr.Read()
                        Col.Add(dr("dvRef"), dr("FullName"))
                    Loop
                    dr.Close()
                Else
                    dr.Close()
                End If

            Catch ex As Exception
                ' The built SQL is appended to the log message so the exact failing statement can
                ' be seen.
                WriteMon("Error", "Failed to retrieve Energy Data in GetEnergyRefs2 : " & ex.Message & ": " & sSql)
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End SyncLock

        'returns a sortedlist
        Return Col

    End Function

#End Region


End Class
End Namespace
