Imports System.Drawing
Imports System.Globalization
Imports HomeSeerAPI
Imports Scheduler
Imports ZedGraph

Namespace SyvoNia
''' <summary>
''' State and drawing behind energy.html (WebUIEnergyPage): the selected graph and devices, the
''' usage/cost axis choice, graph images (ZedGraph) and the statistics rows. Registered as
''' "Energy"; that link opens energy.html through the default page.
''' </summary>
Public Class WebUIEnergyPageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Public Class eref
        Public ref As Integer
        Public name As String = ""
        Public selected As Boolean
    End Class

    Public Class energy_graph
        Public id As Integer
        Public name As String = ""
        Public selected As Boolean
    End Class

    ''' <summary>The graph shown on the page; Nothing until chosen, then the default graph.</summary>
    Public Graph As EnergyAPIModule.EnergyGraph
    ''' <summary>"0" usage, "1" cost, as last chosen on the page.</summary>
    Public DisplayYAxis As String = ""
    ''' <summary>Once set, Graph.YAxis decides usage/cost instead of each graph data's YAxis.</summary>
    Public YAxisChanged As Boolean
    Private SelectedRefs As New List(Of Integer)

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        state.htmlpage = "energy.html"
        Dim pb As Scheduler.PageBuilderAndMenu.clsPageBuilder = Scheduler.PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("default")
        If pb Is Nothing Then Return MyBase.GetPage(state, queryString)
        pb.PageUserName = state.UserName
        Return pb.GetPage(state, queryString)
    End Function

    ''' <summary>Refs that are not whole numbers are skipped; an empty list means all devices.</summary>
    Public Sub SelectDeviceRefs(ByVal refs As List(Of String))
        Dim sel As New List(Of Integer)
        For Each s As String In refs
            Dim r As Integer
            If Integer.TryParse(s, r) Then sel.Add(r)
        Next
        SelectedRefs = sel
    End Sub

    Public Function GetEnergyDevicesRefs() As List(Of eref)
        Dim lst As New List(Of eref)
        Dim refs As SortedList(Of Integer, String) = HSDBEnergy.GetEnergyRefs(False)
        If refs Is Nothing Then Return lst
        For Each kv As KeyValuePair(Of Integer, String) In refs
            lst.Add(New eref With {.ref = kv.Key, .name = kv.Value, .selected = SelectedRefs.Contains(kv.Key)})
        Next
        Return lst
    End Function

    Public Function GetGraphs() As List(Of energy_graph)
        Dim lst As New List(Of energy_graph)
        Dim ids As SortedList(Of Integer, String) = HSDBEnergy.GetGraphIDs(False)
        If ids Is Nothing Then Return lst
        Dim cur As EnergyAPIModule.EnergyGraph = CurrentGraph()
        For Each kv As KeyValuePair(Of Integer, String) In ids
            lst.Add(New energy_graph With {.id = kv.Key, .name = kv.Value, .selected = (cur IsNot Nothing AndAlso cur.ID = kv.Key)})
        Next
        Return lst
    End Function

    Private Function CurrentGraph() As EnergyAPIModule.EnergyGraph
        If Graph Is Nothing AndAlso HSDBEnergy IsNot Nothing Then Graph = HSDBEnergy.GetGraph(-1)
        Return Graph
    End Function

    ''' <summary>The selected graph for the selected devices as a PNG data URL (for an img src), or "".</summary>
    Public Function GetGraph() As String
        Dim eg As EnergyAPIModule.EnergyGraph = CurrentGraph()
        If eg Is Nothing Then Return ""
        Using img As Image = GetGraph(eg.ID, String.Join(",", SelectedRefs), 0, 0, "png")
            If img Is Nothing Then Return ""
            Using ms As New IO.MemoryStream
                img.Save(ms, Imaging.ImageFormat.Png)
                Return "data:image/png;base64," & Convert.ToBase64String(ms.ToArray)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Draws graph id: one bar series per linked graph data (e.g. today and yesterday), each
    ''' summing the devices' energy (or cost) per Interval over its period. dvRefs "" uses the
    ''' graph's own device list, and that empty means all devices. Width/height 0 take the first
    ''' graph data's size. format is not used: the caller saves the image as it needs.
    ''' </summary>
    Public Function GetGraph(ByVal id As Integer, ByVal dvRefs As String, ByVal width As Integer, ByVal height As Integer, ByVal format As String) As Image
        If HSDBEnergy Is Nothing Then Return Nothing
        Dim eg As EnergyAPIModule.EnergyGraph = HSDBEnergy.GetGraph(id)
        If eg Is Nothing Then Return Nothing
        Dim datas As List(Of EnergyAPIModule.EnergyGraphData) = HSDBEnergy.GetLinkedGraphData(eg.ID)
        If datas Is Nothing OrElse datas.Count = 0 Then Return Nothing
        If StringIsNullOrEmpty(dvRefs) Then dvRefs = If(eg.dvRefs, "")
        If width <= 0 Then width = CInt(datas(0).Width)
        If height <= 0 Then height = CInt(datas(0).Height)

        Dim g As New SyvoNia.Graph(Math.Max(width, 100), Math.Max(height, 60))
        Dim pane As GraphPane = g.GraphPane
        pane.Title.Text = eg.Name
        pane.Title.IsVisible = True
        Dim colors() As Color = {Color.SteelBlue, Color.Orange, Color.SeaGreen, Color.IndianRed}
        Dim labels As String() = Nothing
        Dim cost As Boolean

        For i As Integer = 0 To datas.Count - 1
            Dim gd As EnergyAPIModule.EnergyGraphData = datas(i)
            If YAxisChanged AndAlso Graph IsNot Nothing Then cost = (CInt(Graph.YAxis) = 1) Else cost = (CInt(gd.YAxis) = 1)
            Dim startDate As Date
            Dim endDate As Date
            If gd.StartDate <> Date.MinValue AndAlso gd.EndDate > gd.StartDate Then
                startDate = gd.StartDate
                endDate = gd.EndDate
            Else
                startDate = If(CInt(gd.FirstOf) <> 0, PeriodStart(Now, CInt(gd.gbInterval)), Now)
                startDate = AddInterval(startDate, CInt(gd.gbInterval), -CInt(gd.GoBack))
                endDate = AddInterval(startDate, CInt(gd.tsInterval), Math.Max(CInt(gd.Timespan), 1))
            End If

            Dim starts As New List(Of Date)
            Dim d As Date = startDate
            While d < endDate AndAlso starts.Count < 1000
                starts.Add(d)
                d = AddInterval(d, CInt(gd.Interval), 1)
            End While
            If starts.Count = 0 Then Continue For
            Dim xs(starts.Count - 1) As Double
            Dim sums(starts.Count - 1) As Double
            For k As Integer = 0 To starts.Count - 1
                xs(k) = k + 1
            Next

            Dim refList As New List(Of String)(dvRefs.Split({","c}, StringSplitOptions.RemoveEmptyEntries))
            If refList.Count = 0 Then refList.Add("-1")
            For Each r As String In refList
                Dim rows As List(Of EnergyAPIModule.EnergyData) = HSDBEnergy.GetEnergyDataMatch_byDevice_Date(r.Trim, startDate, endDate)
                If rows Is Nothing Then Continue For
                For Each e As EnergyAPIModule.EnergyData In rows
                    Dim idx As Integer = starts.FindLastIndex(Function(s) s <= e.Amount_Start)
                    If idx < 0 Then Continue For
                    sums(idx) += If(cost, e.Amount * e.Rate, e.Amount)
                Next
            Next

            pane.AddBar(gd.Name, xs, sums, colors(i Mod colors.Length))
            If labels Is Nothing Then labels = starts.Select(Function(s) PeriodLabel(s, CInt(gd.Interval))).ToArray
        Next

        pane.XAxis.Type = AxisType.Text
        pane.XAxis.Scale.TextLabels = labels
        pane.XAxis.Title.Text = ""
        pane.YAxis.Title.Text = If(cost, "Cost (" & CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol & ")", "kWh")
        g.AxisChange()
        Return g.GenerateImage()
    End Function

    ''' <summary>
    ''' One statistics row: "label,usage kWh,cost" (columns split on commas, numbers written
    ''' invariantly), or "label usage kWh / cost" when asColumns is False. stat is an
    ''' EnergyDatabase.eGraphStat; dvRefs Nothing uses the selected devices.
    ''' </summary>
    Public Function BuildGraphStatString(ByVal label As String, ByVal stat As Integer, ByVal dvRefs As String, ByVal asColumns As Boolean) As String
        Dim usage As Double
        Dim price As Double
        If dvRefs Is Nothing Then dvRefs = String.Join(",", SelectedRefs)
        If stat = AlvoTra.EnergyDatabase.eGraphStat.Current Then
            Dim last As EnergyAPIModule.EnergyData = HSDBEnergy.GetEnergyLast()
            If last IsNot Nothing Then
                usage = last.Amount
                price = last.Amount * last.Rate
            End If
        Else
            Dim st As String(,) = HSDBEnergy.GetGraphStats(New List(Of AlvoTra.EnergyDatabase.eGraphStat) From {CType(stat, AlvoTra.EnergyDatabase.eGraphStat)}, dvRefs)
            If st IsNot Nothing Then
                If Not StringIsNullOrEmpty(st(0, 0)) Then usage = CDbl(st(0, 0))
                If Not StringIsNullOrEmpty(st(0, 1)) Then price = CDbl(st(0, 1))
            End If
        End If
        Dim sUsage As String = usage.ToString("0.0", CultureInfo.InvariantCulture) & " kWh"
        Dim sCost As String = CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol & price.ToString("0.00", CultureInfo.InvariantCulture)
        If asColumns Then Return label & "," & sUsage & "," & sCost
        Return label & " " & sUsage & " / " & sCost
    End Function

    ' Interval codes as stored in GraphData: 0 minute, 1 hour, 2 day, 3 week, 4 month, 5 quarter, 6 year.
    Private Shared Function AddInterval(ByVal d As Date, ByVal interval As Integer, ByVal n As Integer) As Date
        Select Case interval
            Case 0 : Return d.AddMinutes(n)
            Case 1 : Return d.AddHours(n)
            Case 2 : Return d.AddDays(n)
            Case 3 : Return d.AddDays(7 * n)
            Case 4 : Return d.AddMonths(n)
            Case 5 : Return d.AddMonths(3 * n)
            Case Else : Return d.AddYears(n)
        End Select
    End Function

    Private Shared Function PeriodStart(ByVal d As Date, ByVal interval As Integer) As Date
        Select Case interval
            Case 0 : Return New Date(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0)
            Case 1 : Return New Date(d.Year, d.Month, d.Day, d.Hour, 0, 0)
            Case 2 : Return d.Date
            Case 3 : Return d.Date.AddDays(-CInt(d.DayOfWeek))
            Case 4 : Return New Date(d.Year, d.Month, 1)
            Case 5 : Return New Date(d.Year, ((d.Month - 1) \ 3) * 3 + 1, 1)
            Case Else : Return New Date(d.Year, 1, 1)
        End Select
    End Function

    Private Shared Function PeriodLabel(ByVal d As Date, ByVal interval As Integer) As String
        Select Case interval
            Case 0, 1 : Return d.ToString("HH:mm")
            Case 2 : Return d.ToString("ddd d")
            Case 3 : Return d.ToShortDateString
            Case 4, 5 : Return d.ToString("MMM")
            Case Else : Return d.Year.ToString
        End Select
    End Function

End Class
End Namespace
