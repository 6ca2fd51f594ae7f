Imports Xunit

''' <summary>Log lines written into the log database and read back on log.html, with its filters.</summary>
<Collection("program")>
Public Class LogTests

    Private ReadOnly prog As SharedProgram

    Public Sub New(prog As SharedProgram)
        Me.prog = prog
    End Sub

    ''' <summary>A plug-in's WriteLog goes through the log queue into the database; log.html reads it back, and so
    ''' does the plug-in, the whole log and filtered by type and priority.</summary>
    <Fact>
    Public Sub PluginLogLineIsStoredAndShownOnLogPage()
        Dim text As String = "d1-written-" & Guid.NewGuid().ToString("N")
        Using client = Connect(Of IHSApplication)()
            Dim hs As IHSApplication = client.ServiceProxy
            hs.WriteLog("D1 Type", text)
            RunningProgram.WaitFor(Function() prog.Http("/log.html").Contains("<td>D1 Type</td><td>Legacy-Plugin</td><td>" & text & "</td>"), 30)
            Assert.Contains(text, hs.GetLog_Date(Date.MinValue, Date.MaxValue).Select(Function(e) e.LogText))

            hs.WriteLogDetail("D1 TypeP", text & "-p", "", 5, "")
            hs.WriteLogDetail("D1 TypeQ", text & "-q", "", 5, "")
            RunningProgram.WaitFor(Function() prog.Http("/log.html").Contains(text & "-q"), 30)
            Assert.Equal({text & "-p"}, hs.GetLog_FullFilter(Date.MinValue, Date.MaxValue, "D1 TypeP", "", False, 5, 5, True, 0, True).Select(Function(e) e.LogText))
        End Using
    End Sub

    ''' <summary>The search phrase and the type filter keep only matching rows; clearing them brings the rest back.</summary>
    <Fact>
    Public Sub LogPageFiltersBySearchAndType()
        Dim a As String = "d1-filter-a-" & Guid.NewGuid().ToString("N")
        Dim b As String = "d1-filter-b-" & Guid.NewGuid().ToString("N")
        Using client = Connect(Of IHSApplication)()
            client.ServiceProxy.WriteLog("D1 TypeA", a)
            client.ServiceProxy.WriteLog("D1 TypeB", b)
        End Using
        RunningProgram.WaitFor(Function() prog.Http("/log.html").Contains(b), 30)
        Try
            prog.Http("/log.html", "action=search_log&search_log_phrase=" & a)
            Dim page As String = prog.Http("/log.html")
            Assert.Contains(a, page)
            Assert.DoesNotContain(b, page)

            prog.Http("/log.html", "action=clear_search")
            prog.Http("/log.html", "action=select_type&value=D1+TypeB")
            page = prog.Http("/log.html")
            Assert.Contains(b, page)
            Assert.DoesNotContain(a, page)
        Finally
            prog.Http("/log.html", "action=clear_search")
            prog.Http("/log.html", "action=select_type&value=Any")
        End Try
    End Sub

End Class
