Imports System.IO
Imports Scheduler

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault

    ' The device / dashboard poll thread (DevicesPost and DashboardPost "poll"); one at a time.
    Private Shared pollth As System.Threading.Thread

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
        camlock = New Object
        Global_UtilsVALBEDEX.functions.Init()
    End Sub

    ''' <summary>
    ''' Every .html request lands here (registered as "default"): state.htmlpage names the file
    ''' under html\, which is rendered as a template. A missing file renders error.html with
    ''' errorcode=404. search.html first runs the global search for ?phrase=.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String
        Me.ContentType = "text/html"
        If queryString Is Nothing Then queryString = ""
        If queryString.StartsWith("?") Then queryString = queryString.Substring(1)

        Dim htmlFolder As String = FixPath(gExePath & "\html")
        Dim sFile As String = FixPath(gExePath & "\html\" & state.htmlpage)
        If Not PathIsUnderFolder(htmlFolder, sFile) OrElse Not File.Exists(sFile) Then
            state.returnErrorCode = "404"
            sFile = FixPath(gExePath & "\html\error.html")
            If state.htmlpage = "error.html" OrElse Not File.Exists(sFile) Then
                Return "<html><body><h2>404 Not Found: " & System.Web.HttpUtility.HtmlEncode(state.htmlpage) & "</h2></body></html>"
            End If
            queryString = "errorcode=404"
        End If

        Dim hq As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(queryString)
        ' The error page answers with the code it shows (errorcode=404 from the file sender).
        If state.htmlpage.ToLower = "error.html" AndAlso Not StringIsNullOrEmpty(hq("errorcode")) Then state.returnErrorCode = hq("errorcode")
        ' historydata.html?ref=|refs=... is the history data endpoint (JSON / CSV), not the page.
        If state.htmlpage.ToLower = "historydata.html" AndAlso (hq("ref") IsNot Nothing OrElse hq("refs") IsNot Nothing) Then Return HistoryData(state, hq)

        ' search.html?phrase=... lists what DoGlobalSearch finds (search_results).
        If state.htmlpage.ToLower = "search.html" Then
            Dim phrase As String = System.Web.HttpUtility.ParseQueryString(queryString)("phrase")
            If Not StringIsNullOrEmpty(phrase) Then DoGlobalSearch(phrase)
        End If

        Return gWebServer.TemplateFile(state, File.ReadAllText(sFile), queryString, sFile)
    End Function

End Class
End Namespace
