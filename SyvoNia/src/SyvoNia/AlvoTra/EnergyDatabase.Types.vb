' Declares the enums, helper classes and three SQLite routines of the partial EnergyDatabase
' class. Each routine holds DBLock for its whole run and gets a fresh connection from
' GetConnectionADODB. It then runs its SQL, reports any exception through WriteMon, and closes and
' disposes the connection in its Finally block. The linked-graph lookup opens in Read mode, while
' raw SQL and data clearing open in ReadWrite. When no connection is returned, a routine exits at
' once without running any SQL.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace SyvoNia.AlvoTra
Partial Class EnergyDatabase

    ''' <summary>
    ''' The three-state result lets a failed check be told apart from a plain "No".
    ''' </summary>
    Public Enum enumExistsDB
        Yes
        No
        Error_Occurred
    End Enum

    ''' <summary>
    ''' GetConnectionADODB takes these as its open mode; this file asks only for Read and ReadWrite.
    ''' </summary>
    Public Enum DBOpenMode
        Unknown
        Read
        ReadWrite
        Exclusive
    End Enum

    Public Enum eGraphStat
        LastHour = 0 ' Don't change number
        Today = 1 ' Don't change number
        Yesterday = 2 ' Don't change number
        Month = 3 ' Don't change number
        ThisMonth = 4 ' Don't change number
        LastMonth = 5 ' Don't change number
        ThisYear = 6 ' Don't change number
        ProjectedDay = 7 ' This is calulated in the View when 'Today' and is based on 'Today' usage and Year Avg ReadingsPerDay
        ProjectedMonth = 8 ' calulated in the View when 'Today' is past 7th of the Month
        Current = 9 ' The Current Reading
        MultipleStats = 10
    End Enum

    ''' <summary>
    ''' SQLite evaluates "X REGEXP Y" by calling this function with Y first and X second. So args(0)
    ''' is the pattern and args(1) is the text tested.
    ''' </summary>
    <SQLiteFunction(Name:="REGEXP", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class MyRegEx
        Inherits SQLiteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            ' Convert.ToString turns NULL into an empty string, so a NULL pattern becomes an empty
            ' pattern and matches any text.
            Return Regex.IsMatch(Convert.ToString(args(1)), Convert.ToString(args(0)))
        End Function
    End Class

    ''' <summary>
    ''' Groups three SQLiteDataAdapter instances with one DataSet as a single object.
    ''' </summary>
    Public Class DSDAObjects
        Public DA1 As SQLiteDataAdapter
        Public DA2 As SQLiteDataAdapter
        Public DA3 As SQLiteDataAdapter
        Public DS As DataSet
    End Class


    ''' <summary>
    ''' Returns the GraphData rows linked to graph ID through LinkedGraphs.
    ''' </summary>
    Public Function GetLinkedGraphData(ID As Integer) As List(Of EnergyAPIModule.EnergyGraphData)
        Dim ecmd As SQLiteCommand = Nothing
        Dim r As SQLiteDataReader = Nothing
        Dim sSQL As String
        Dim sList As New List(Of EnergyAPIModule.EnergyGraphData)
        Dim tEGD As EnergyAPIModule.EnergyGraphData
        Dim tstring As String = ""

        SyncLock DBLock
            Dim conn As SQLiteConnection = GetConnectionADODB(DBOpenMode.Read)
            If conn Is Nothing Then
                ' Returns Nothing when no connection is available, but an empty list when the
                ' query finds no links, so callers see the two cases differently.
                Return Nothing
            End If
            Try
                ' ID is an Integer, so the concatenated SQL can only hold digits and an optional
                ' sign. Only rows whose PrimaryID equals ID are joined.
                sSQL = "SELECT GraphData.* FROM GraphData INNER JOIN LinkedGraphs ON LinkedGraphs.LinkedID = GraphData.ID WHERE LinkedGraphs.PrimaryID = " & ID
                ecmd = conn.CreateCommand
                ecmd.CommandText = sSQL
                r = ecmd.ExecuteReader

                If r.HasRows Then

                    While r.Read()

                        tEGD = New EnergyAPIModule.EnergyGraphData
                        tEGD.ID = r.Item("ID")
                        tEGD.Name = r.Item("Name")
                        tEGD.Type = CType(r.Item("Type"), EnergyAPIModule.eGraphType)
                        tEGD.Interval = CType(r.Item("Interval"), EnergyAPIModule.eGraphInterval)

                        ' StartDate and EndDate are read by ordinal, so this depends on GraphData
                        ' keeping them as its fifth and sixth columns. An empty string leaves the
                        ' date at its default.
                        tstring = r.GetString(4).ToString
                        If Not tstring = "" Then tEGD.StartDate = CDate(tstring)
                        tstring = r.GetString(5).ToString
                        If Not tstring = "" Then tEGD.EndDate = CDate(tstring)

                        tEGD.GoBack = r.Item("GoBack")
                        tEGD.gbInterval = CType(r.Item("gbInterval"), EnergyAPIModule.eGraphInterval)

                        tEGD.Timespan = r.Item("Timespan")
                        tEGD.tsInterval = CType(r.Item("tsInterval"), EnergyAPIModule.eGraphInterval)

                        tEGD.FirstOf = CInt(r.Item("FirstOf"))
                        tEGD.DynamicCalc = r.Item("DynamicCalc")
                        tEGD.dvRefs = r.Item("dvRefs")
                        tEGD.Width = r.Item("Width")
                        tEGD.Height = r.Item("Height")
                        tEGD.MobileWidth = r.Item("MobileWidth")
                        tEGD.MobileHeight = r.Item("MobileHeight")
                        tEGD.DefaultGraph = CInt(r.Item("DefaultGraph"))
                        tEGD.YAxis = CInt(r.Item("YAxis"))
                        sList.Add(tEGD)

                    End While

                    r.Close()

                Else
                    r.Close()
                    'No Data
                End If
            Catch ex As Exception
                ' After an error, the list still holds every graph read before the failure, and
                ' that partial list is returned.
                WriteMon("Error", "Failed to retrieve Energy GraphData : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                ecmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

            Return sList
        End SyncLock
    End Function

    Public Function ProcessSQL(ByVal SQL As String) As DataTable
        Dim dt As DataTable = New DataTable
        Dim r As SQLiteDataReader = Nothing
        Dim conn As SQLiteConnection = Nothing
        Dim ecmd As SQLiteCommand = Nothing
        SyncLock DBLock

            Try
                conn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If conn Is Nothing Then
                    Return Nothing
                End If

                ecmd = conn.CreateCommand

                ' Any statement containing "SELECT" anywhere, such as an INSERT ... SELECT, takes
                ' the reader path and loads its rows into the table. Every other statement returns
                ' an empty table.
                If InStr(SQL, "SELECT") > 0 Then
                    ecmd.CommandText = SQL
                    r = ecmd.ExecuteReader
                    dt.Load(r)

                    r.Close()

                Else
                    ecmd.CommandText = SQL
                    ecmd.ExecuteNonQuery()
                End If

            Catch ex As Exception
                ' The table built so far is still returned after an error, so callers get an empty
                ' or partial table rather than Nothing.
                WriteMon("Error", "Failed to process SQL : " & ex.Message & " : " & SQL, "", 0, "HomeSeer", 0, True, 0, 0)

            Finally
                If ecmd IsNot Nothing Then ecmd.Dispose()
                If conn IsNot Nothing Then
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

            Return dt
        End SyncLock
    End Function

    Public Sub ClearEnergyData()
        Dim dt As DataTable = New DataTable
        Dim conn As SQLiteConnection = Nothing
        Dim ecmd As SQLiteCommand = Nothing
        SyncLock DBLock
            Try
                conn = GetConnectionADODB(DBOpenMode.ReadWrite)
                If conn Is Nothing Then
                    Return
                End If
                ' Both deletes run in one transaction. If either fails, Commit is skipped and the
                ' uncommitted work is dropped when the connection closes, so neither table is left
                ' half cleared.
                Dim t As SQLiteTransaction = conn.BeginTransaction

                Dim sSQL As String = "DELETE FROM Energy"
                ecmd = conn.CreateCommand
                ecmd.CommandText = sSQL
                ecmd.ExecuteNonQuery()
                ' The first command is disposed here because the variable is reused next; only the
                ' second command is disposed in Finally.
                ecmd.Dispose()

                sSQL = "DELETE FROM EnergyData"
                ecmd = conn.CreateCommand
                ecmd.CommandText = sSQL
                ecmd.ExecuteNonQuery()

                t.Commit()

            Catch ex As Exception
                WriteMon("Error", "Failed to delete records from Energy Database : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Finally
                If ecmd IsNot Nothing Then ecmd.Dispose()
                If conn IsNot Nothing Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
        End SyncLock
    End Sub

End Class
End Namespace
