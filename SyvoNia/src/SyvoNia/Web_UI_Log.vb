' Renders the event log web page and handles the form posts that come back from it. The filter and
' paging values are shared fields from the imported Web_UI_Log_Globals. postBackProc writes them
' from posted fields, and GetPage and BuildLogPanel read them back to preselect controls and fetch
' entries. Entries are paged 1000 at a time: Log_Page_Index steps by 1000, and Log_Page_Start_Col
' maps each page index to the start index BuildLogPanel used for it, so a Previous post can only
' restore a page that has already been built. Auto update works through a hidden div whose text is
' posted as action=update_log, and that post replaces the logentriesdiv contents when the match
' count changes.
Imports System.Collections.Specialized
Imports System.Web
Imports System.Text
Imports System.Threading
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports SyvoNia.Web_UI_Log_Globals

Namespace SyvoNia
''' <summary>
''' A page class built on clsPageBuilder. Its filter and paging state is not held per instance: it
''' comes from the imported Web_UI_Log_Globals, so every render and post of this page reads and
''' writes the same values.
''' </summary>
Public Class Web_UI_Log
    Inherits clsPageBuilder

    ''' <summary>
    ''' Passed as the owning page to every control built here. It is also the id of the outer div
    ''' and the page that the auto update ajax handler posts to.
    ''' </summary>
    Public Const PAGE_NAME As String = "EventLog"

    ''' <summary>
    ''' Set from HSDBLog.GetLogLastID right after GetPage builds the log panel. It is written into
    ''' the hidden auto update div as lastlogid.
    ''' </summary>
    Dim LastLogIDFetched As Integer

    ''' <summary>
    ''' Checked and set only in the update_log branch of postBackProc. It is cleared after the inner
    ''' Try, so a throwing count or panel build does not leave it set.
    ''' </summary>
    Private logbusy As Boolean 'this boolean acts like a semaphore so that only one thread can modify the log at a time
    ''' <summary>
    ''' The match count seen at the last auto update rebuild. It starts at 0, so the first poll that
    ''' sees a nonzero count rebuilds the panel.
    ''' </summary>
    Private last_entry As Integer

    Public Sub New(pagename As String)
        MyBase.New(pagename)
    End Sub
    ''' <summary>
    ''' Returns False only when every filter value equals its startup default. That means a start
    ''' date equal to the app start time to the second, a start time at the app start hour and
    ''' minute, an end time of 23:59, priority 0, no type, text, error code or source, and an end
    ''' date still in the future. For example, after Apply with priority 2 selected, Log_Priority is
    ''' 2 and the result is True, so GetPage labels the tab "Filter (Enabled)".
    ''' </summary>
    Private Function FilterSet() As Boolean
        If Log_Date_Start.Year = SC_Main.AppStartDateTime.Year And Log_Date_Start.Month = SC_Main.AppStartDateTime.Month And Log_Date_Start.Day = SC_Main.AppStartDateTime.Day And _
            Log_Date_Start.Hour = SC_Main.AppStartDateTime.Hour And Log_Date_Start.Minute = SC_Main.AppStartDateTime.Minute And Log_Date_Start.Second = SC_Main.AppStartDateTime.Second _
            And Log_Time_Start_HR = SC_Main.AppStartDateTime.Hour And Log_Time_End_HR = 23 And Log_Time_Start_MN = SC_Main.AppStartDateTime.Minute And Log_Time_End_MN = 59 And Log_Priority = 0 _
            And Log_Show_NoPri = True And Log_Type = "" And Log_ErrorCode = 0 And Log_ErrorCode_ShowAll = Nothing And Log_From = "" And Log_Date_End > Now And Log_Entry_Text = "" Then
            Return False ' Default filter selected
        Else
            Return True ' Custom filter selected
        End If
    End Function
    ''' <summary>
    ''' Parses Data as a query string and tests each known field on its own. One post can therefore
    ''' run several blocks, in the order written. The blocks update the shared log state and queue
    ''' work in pageCommands or divToUpdate. Every path except the startup/shutdown exit ends by
    ''' handing the post to the base class.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String
        Dim parts As NameValueCollection

        Dim dlDate As DateTime

        ' During startup or shutdown the post is dropped without touching any state or calling the
        ' base class.
        If gInShutDown Or gStartingUp Then Return ""

        ' Defaults for the Apply block. A checkbox that is not posted as "checked" leaves its flag
        ' False, and a number that fails to parse becomes -1.
        Dim entryRegex As Boolean = False
        Dim log_show_nopri As Boolean = False
        Dim log_start_dt As Integer = -1
        Dim log_end_dt As Integer = -1

        parts = HttpUtility.ParseQueryString(Data)
        If parts Is Nothing Then Return MyBase.postBackProc(state, Data)

        ' Next page. For example, a posted log_page_index of 0 becomes 1000. The posted id_end
        ' becomes the start of the new page, and id_start is kept as the start of the page being
        ' left.
        If parts("page_next") = "Submit" Then
            'update the start index
            Log_Page_Index = Convert.ToInt32(parts("log_page_index"))
            'go to the next page
            Log_Page_Index += 1000
            'Get the filtered start index from the post parts.
            Log_Page_Filtered_Start_Index = Convert.ToInt32(parts("id_end"))
            Log_Page_Previous_Page_Start_Index = Convert.ToInt32(parts("id_start"))
            pageCommands.Add("REFRESH", True)
        End If

        ' Previous page. For example, a posted index of 2000 becomes 1000, and the start recorded
        ' for page 1000 by BuildLogPanel is loaded. An index of 0 stays 0. If no start was
        ' recorded for that page, or the lookup throws, the start becomes 0.
        If parts("page_previous") = "Submit" Then
            'update the start index of the current page so we can get the start index of the previous page (since previous pages start at higher indexes)
            Log_Page_Index = Convert.ToInt32(parts("log_page_index"))
            If Log_Page_Index > 0 Then Log_Page_Index -= 1000
            'go to the previous page
            Try
                Log_Page_Filtered_Start_Index = CInt(Log_Page_Start_Col.Item(Log_Page_Index))
            Catch ex As System.Exception
                Log_Page_Filtered_Start_Index = 0
            End Try
            pageCommands.Add("REFRESH", True)
        End If

        ' The auto update poll. Only when the number of matching entries has changed since the
        ' last poll is the panel rebuilt and sent back to replace logentriesdiv. Any error is
        ' swallowed, so a failed poll returns an ordinary base result.
        If parts("action") = "update_log" Then
            Try
                If Not logbusy Then
                    logbusy = True
                    Try
                        ' Asks only for the match count, so an unchanged log costs no HTML build.
                        Dim lastentry As Integer = gLogSystem.GetDBLogDataMatchCountOnly
                        If lastentry <> last_entry Then
                            divToUpdate.Add("logentriesdiv", BuildLogPanel)
                            ' Recorded only after the panel is built, so the next poll compares
                            ' against the count that was actually displayed.
                            last_entry = lastentry
                            ' With the newest entries at the bottom, the client is told to scroll
                            ' the logentries region to its end after the replacement.
                            If gLogOrderBottom Then pageCommands.Add("executefunction", "$('#logentries').scrollTop($('#logentries')[0].scrollHeight);")
                        End If
                    Catch ex As Exception
                    End Try
                    logbusy = False
                End If
            Catch ex As System.Exception
            End Try
        End If

        ' Remembers the slider state, so the next GetPage renders the filter tab already open or
        ' closed.
        If parts("slfilter") = "filter_open" Then
            Log_Filter_SLider_Is_Open = True
        End If
        If parts("slfilter") = "filter_close" Then
            Log_Filter_SLider_Is_Open = False
        End If

        ' The settings image button sends the client to the Setup page.
        If parts("Settings") = "Submit" Then
            pageCommands.Add("newpage", "Setup")
        End If

        ' This runs after the earlier page_previous block in the same post. It keeps the start
        ' index that was just loaded, with a floor of 0. For example, a stored start of 2500
        ' stays 2500, and a stored start of -1 becomes 0.
        If parts("page_previous") = "Submit" Then
            'PAINT ENTRIES STARTING FROM CURRENT FILTERED START INDEX, GOING BACKWARDS
            If Log_Page_Filtered_Start_Index < 0 Then Log_Page_Filtered_Start_Index = 0
            pageCommands.Add("REFRESH", True)
        End If

        ' The checkbox posts "checked" or "unchecked". Either value reloads /EventLog, so GetPage
        ' adds or drops the 2000 ms refresh interval and the hidden poll div.
        If parts("cb_auto_update") = "checked" Then
            Log_Auto_Update = True
            pageCommands.Add("newpage", "/EventLog")
        End If
        If parts("cb_auto_update") = "unchecked" Then
            Log_Auto_Update = False
            pageCommands.Add("newpage", "/EventLog")
        End If
        ' Clear View. After clearing the filter in gLogSystem, the start date is set to the
        ' current time, so only entries from this moment on match.
        If parts("but_clear_view") = "Submit" Then
            gLogSystem.ClearFilter()
            Log_Date_Start = Now
            pageCommands.Add("REFRESH", True)
        End If
        If parts("but_refresh") = "Submit" Then
            pageCommands.Add("REFRESH", True)
        End If
        ' Reset clears the filter in gLogSystem and refreshes without moving the start date.
        If parts("but_clear_filter") = "Submit" Then
            gLogSystem.ClearFilter()
            pageCommands.Add("REFRESH", True)
        End If

        ' Apply. Each filter field is copied from the form into the shared state. A date that
        ' cannot be parsed becomes Nothing (DateTime.MinValue), and a number that cannot be parsed
        ' becomes -1. The dates and times are then normalised.
        If parts("but_search") = "Submit" Then
            Log_Entry_Text = parts("tb_search") : If Log_Entry_Text Is Nothing Then Log_Entry_Text = ""
            Try : dlDate = CDate(parts("dl_start_date")) : Catch ex As System.Exception : dlDate = Nothing : End Try
            Log_Date_Start = dlDate
            Try : dlDate = CDate(parts("dl_end_date")) : Catch ex As System.Exception : dlDate = Nothing : End Try
            Log_Date_End = dlDate
            Try : log_start_dt = Convert.ToInt32(parts("dl_start_hr")) : Catch ex As System.Exception : log_start_dt = -1 : End Try
            Log_Time_Start_HR = log_start_dt
            Try : log_end_dt = Convert.ToInt32(parts("dl_end_hr")) : Catch ex As System.Exception : log_end_dt = -1 : End Try
            Log_Time_End_HR = log_end_dt
            Try : log_start_dt = Convert.ToInt32(parts("dl_start_mn")) : Catch ex As System.Exception : log_start_dt = -1 : End Try
            Log_Time_Start_MN = log_start_dt
            Try : log_end_dt = Convert.ToInt32(parts("dl_end_mn")) : Catch ex As System.Exception : log_end_dt = -1 : End Try
            Log_Time_End_MN = log_end_dt
            Try : log_start_dt = Convert.ToInt32(parts("dl_priority")) : Catch ex As System.Exception : log_start_dt = -1 : End Try
            Log_Priority = log_start_dt
            ' Only an explicit "checked" turns Ignore Priority on. A missing field leaves it off.
            If parts("cb_priority_records") = "checked" Then log_show_nopri = True
            Log_Type = parts("dl_type")
            ' "Any" is stored as an empty string, the same value FilterSet treats as no type
            ' filter.
            If Log_Type = "Any" Then Log_Type = ""
            Try : log_end_dt = Convert.ToInt32(parts("dl_errorcode")) : Catch ex As System.Exception : log_end_dt = -1 : End Try
            Log_ErrorCode = log_end_dt
            If parts("cb_regex") = "checked" Then entryRegex = True
            Log_Show_NoPri = log_show_nopri
            Log_Entry_Regex = entryRegex
            ' Validation of Log_Date_Start and Log_Date_End
            If Log_Date_End < Log_Date_Start Then ' End Date less than Start Date
                Log_Date_End = Log_Date_Start ' Change End Date to same as Start Date if End Date is less
                If Log_Date_Start = Nothing Then Log_Date_End = DateTime.MaxValue ' If Start Date is changed to nothing, change End Date to max date
            End If
            ' Without a start date the start hour and minute are meaningless, so they are reset to
            ' -1 and the time droplists show no start time.
            If Log_Date_Start = Nothing Then
                Log_Time_Start_HR = -1 '
                Log_Time_Start_MN = -1 ' No Start Date means no Start Time
            End If
            If Log_Date_End = DateTime.MaxValue Then
                Log_Time_End_HR = -1 ' 
                Log_Time_End_MN = -1 ' No End Date means No End Time
            End If
            ' Update the Duration Dates based on the Duration Time.
            If Log_Date_Start > Nothing Then
                If Log_Time_Start_HR >= 0 Then Log_Date_Start = New Date(Log_Date_Start.Year, Log_Date_Start.Month, Log_Date_Start.Day, Log_Time_Start_HR, Log_Date_Start.Minute, 0)
                If Log_Time_Start_MN >= 0 Then Log_Date_Start = New Date(Log_Date_Start.Year, Log_Date_Start.Month, Log_Date_Start.Day, Log_Date_Start.Hour, Log_Time_Start_MN, 0)
                Log_Date_Start = Log_Date_Start.AddSeconds(SC_Main.AppStartDateTime.Second)
            End If
            ' The end date takes the chosen hour and minute with seconds 0. For example, 5/12 with
            ' 23 and 59 becomes 5/12 23:59:00. The app start seconds are not added here.
            If Log_Date_End < DateTime.MaxValue Then
                If Log_Time_End_HR >= 0 Then Log_Date_End = New Date(Log_Date_End.Year, Log_Date_End.Month, Log_Date_End.Day, Log_Time_End_HR, Log_Date_End.Minute, 0)
                If Log_Time_End_MN >= 0 Then Log_Date_End = New Date(Log_Date_End.Year, Log_Date_End.Month, Log_Date_End.Day, Log_Date_End.Hour, Log_Time_End_MN, 0)
            End If
            'Filter is changed, paint entries starting with the latest:
            Log_Page_Filtered_Start_Index = 0 'page index set to zero so the display shows the latest entries.

            pageCommands.Add("REFRESH", True)
        End If
        ' Showing the source thread and hiding FE entries are always set to opposite values.
        If parts("cb_show_from") = "checked" Then
            Log_Show_From = True
            Log_Hide_FE = False
            pageCommands.Add("REFRESH", True)
        End If
        If parts("cb_show_from") = "unchecked" Then
            Log_Show_From = False
            Log_Hide_FE = True
            pageCommands.Add("REFRESH", True)
        End If
        Return MyBase.postBackProc(state, Data)
    End Function
    ''' <summary>
    ''' Builds the full page. A guest is always refused. A normal user also needs event log page
    ''' access. A query of loadlog=yes returns only the log panel fragment. Otherwise the page gets
    ''' the filter slider form, the auto update and settings row, the column header table, the log
    ''' panel and, when auto update is on, the hidden poller.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As Scheduler.StateObject, queryString As String) As String
        Dim stb As New Text.StringBuilder
        Try 'to build the page
            ' Requests the scrolling region, checkbox and block UI scripts instead of the full
            ' jQuery set.
            UsesJqAll = False
            UsesjqScrollingRegion = True
            UsesjqCheckBox = True
            UsesjqBlockUI = True

            reset()

            stb.Append(AddTitleBar("Log", state.UserName, False))

            'Check if current user is a web guest
            If CheckUserAccess(USER_GUEST) Then
                stb.Append("<b>Web guests cannot access this page</b>")
                AddBody(stb.ToString)
                Return BuildPage()
            End If

            'Check if current user has access to this page
            If CheckUserAccess(USER_NORMAL) Then
                If Not CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.PAGE_ACCESS_EVENTLOG) Then
                    stb.Append("<b>User " & state.UserName & " does not have access to this page</b>")
                    AddBody(stb.ToString)
                    Return BuildPage()
                End If
            End If

            Dim parts As System.Collections.Specialized.NameValueCollection = Nothing
            If queryString <> "" Then
                parts = System.Web.HttpUtility.ParseQueryString(queryString)
            End If
            If parts IsNot Nothing Then
                Select Case parts("loadlog")
                    Case "yes"
                        ' Returns the raw panel HTML without AddBody or BuildPage, so the caller
                        ' receives only the entries fragment.
                        Return (BuildLogPanel)
                End Select
            End If 'got a query string

            stb.Append(DivStart(PAGE_NAME, ""))
            stb.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            stb.Append(clsPageBuilder.DivEnd)

            If gLogEnabled Then
                ' With auto update on, the page reloads every 2000 ms.
                If Log_Auto_Update Then RefreshIntervalMilliSeconds = 2000

                'date range
                If gLogEnabled Then
                    stb.Append(FormStart("filterform", "filterform", "Post"))

                    ' create a slider
                    Dim tabsld As New Scheduler.clsJQuery.jqSlidingTab("slfilter", PAGE_NAME, False)
                    tabsld.callGetOnOpenClose = False
                    tabsld.initiallyOpen = Log_Filter_SLider_Is_Open

                    'build the content, note this uses the same builders as the regular page to build the content for the slider
                    Dim tslstb As New StringBuilder

                    tslstb.Append(HTML_StartTable(0, 0, 100))
                    tslstb.Append(HTML_StartRow())
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    tslstb.Append("Search Text") : tslstb.Append("</td>")
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    tslstb.Append("Type") : tslstb.Append("</td>")
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    tslstb.Append("Date Range") : tslstb.Append("</td>")
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    tslstb.Append("Time Range") : tslstb.Append("</td>")
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    tslstb.Append("Priority") : tslstb.Append("</td>")
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    tslstb.Append("Error Code") : tslstb.Append("</td>")
                    tslstb.Append("</tr>" & vbCrLf)
                    tslstb.Append(HTML_StartRow())

                    'SEARCH TEXT
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    ' Prefilled with the current search text. It is posted as tb_search and read
                    ' only when Apply is pressed.
                    Dim sttb As New clsJQuery.jqTextBox("tb_search", "text", Log_Entry_Text, PAGE_NAME, 40, False)
                    sttb.toolTip = "Enter just a word to find any log entry that contains the word, use """" to find an exact match on a complete log entry"
                    sttb.editable = True
                    tslstb.Append(sttb.Build)
                    tslstb.Append("<br>")
                    Dim stcb As New clsJQuery.jqCheckBox("cb_regex", "Regular Expression", PAGE_NAME, True, False)
                    tslstb.Append(stcb.Build)
                    tslstb.Append("</td>") '

                    'TYPE
                    'ONLY SELECT A TYPE IF ITS NOT ALL
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    Dim tydl As New clsJQuery.jqDropList("dl_type", PAGE_NAME, False)
                    ' "Any" is preselected when no type filter is set. It maps back to an empty
                    ' string on Apply.
                    If Log_Type = "" Then : tydl.AddItem("Any", "Any", True) : Else : tydl.AddItem("Any", "Any", False) : End If
                    ' Each distinct type stored in the log becomes an option, and the one equal to
                    ' the current type filter is preselected.
                    Dim allttype As String() = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Log_Type)
                    If allttype IsNot Nothing AndAlso allttype.Length > 0 Then
                        For i As Integer = 0 To allttype.Length - 1
                            If Not StringIsNullOrEmpty(Log_Type) AndAlso Log_Type = allttype(i) Then
                                tydl.AddItem(allttype(i), allttype(i), True)
                            Else
                                tydl.AddItem(allttype(i), allttype(i), False)
                            End If
                        Next
                    End If
                    tslstb.Append(tydl.Build)
                    tslstb.Append("</td>")

                    'DATE RANGE
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    Dim dlsd As New clsJQuery.jqDropList("dl_start_date", PAGE_NAME, False)
                    Dim dled As New clsJQuery.jqDropList("dl_end_date", PAGE_NAME, False)
                    ' The date lists run one day at a time from the oldest log entry to the
                    ' newest.
                    Dim firstentrydate As DateTime = HSDBLog.GetLog_Date(True)
                    Dim lastentrydate As DateTime = HSDBLog.GetLog_Date(False)
                    Dim datelist As New List(Of String)
                    Dim addedentrydate As DateTime = firstentrydate
                    datelist.Add(firstentrydate.ToShortDateString)
                    Try
                        Dim nextentrydate As DateTime = firstentrydate
                        ' For example, with a first entry at 5/1 10:00 and a last at 5/3 09:00:
                        ' 5/1 is added, then 5/2 10:00 and 5/3 10:00 are added, because their
                        ' midnights are not after 5/3 09:00. Next, 5/4 is past the end and 5/3 was
                        ' already added, so the loop exits with three days. An exception, such as
                        ' passing the maximum date, stops the list where it is.
                        Do
                            'this probably fails over DST change
                            nextentrydate = nextentrydate.AddDays(1)
                            If nextentrydate.Date > lastentrydate Then
                                If addedentrydate.Day = lastentrydate.Day Then
                                    Exit Do
                                Else
                                    datelist.Add(lastentrydate.ToShortDateString)
                                    Exit Do
                                End If
                            Else
                                datelist.Add(nextentrydate.ToShortDateString)
                                addedentrydate = nextentrydate
                            End If
                        Loop
                    Catch ex As Exception
                    End Try
                    ' The start list selects the day equal to the current start date. The end list
                    ' selects the day equal to the end date, or else its last day, so an unset end
                    ' date shows the newest day.
                    If datelist.Count >= 1 Then
                        Dim endselected As Boolean = False
                        For i As Integer = 0 To datelist.Count - 1
                            Dim ls As Boolean = False
                            Dim datestr As String = datelist.Item(i)
                            If datestr = Log_Date_Start.ToShortDateString Then ls = True
                            dlsd.AddItem(datestr, datestr, ls)

                            Dim le As Boolean = False
                            If datestr = Log_Date_End.ToShortDateString Then le = True : endselected = True
                            If i = datelist.Count - 1 And Not endselected Then le = True
                            dled.AddItem(datestr, datestr, le)
                        Next
                    End If
                    tslstb.Append(dlsd.Build)
                    tslstb.Append("<br>")
                    tslstb.Append(dled.Build)
                    tslstb.Append("</td>")

                    'TIME RANGE
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    Dim shdrp As New clsJQuery.jqDropList("dl_start_hr", PAGE_NAME, False)
                    Dim smdrp As New clsJQuery.jqDropList("dl_start_mn", PAGE_NAME, False)
                    Dim ehdrp As New clsJQuery.jqDropList("dl_end_hr", PAGE_NAME, False)
                    Dim emdrp As New clsJQuery.jqDropList("dl_end_mn", PAGE_NAME, False)
                    ' The hour option values are 0 to 23, with 0 labelled Midnight. Other hours
                    ' use the server's short time with ":00" removed, so 14:00 shows as "2 PM" in
                    ' a 12-hour culture or as "14" in a 24-hour one. An hour is preselected only
                    ' when a date is set and the stored hour is not -1.
                    For i = 0 To 23
                        Dim ssthr As Boolean = False ' set the hour of the start date
                        Dim sethr As Boolean = False ' set the hour of the end date

                        If Log_Date_Start > Nothing AndAlso Log_Time_Start_HR >= 0 AndAlso Log_Date_Start.Hour = i Then
                            ssthr = True
                        End If
                        If Log_Date_End > Nothing AndAlso Log_Time_End_HR >= 0 AndAlso Log_Date_End.Hour = i Then
                            sethr = True
                        End If
                        If i = 0 Then
                            shdrp.AddItem("Midnight", i.ToString, ssthr)
                            ehdrp.AddItem("Midnight", i.ToString, sethr)
                        Else ' get the time of the hour in the server's time format
                            Dim ts As Date = New Date(Now.Year, Now.Month, Now.Day, i, 0, 0)
                            Dim tss As String = ts.ToShortTimeString
                            tss = Replace(tss, ":00", "")
                            shdrp.AddItem(tss, i.ToString, ssthr)
                            ehdrp.AddItem(tss, i.ToString, sethr)
                        End If
                    Next
                    ' The minute labels are zero padded ("05"), but the posted values are unpadded
                    ' ("5"). Both parse to the same number on Apply.
                    For i = 0 To 59
                        Dim ssthr As Boolean = False ' set the minute of the start date
                        Dim sethr As Boolean = False ' set the minute of the end date

                        If Log_Date_Start > Nothing Then
                            If Log_Time_Start_MN >= 0 AndAlso Log_Date_Start.Minute = i Then
                                ssthr = True
                            End If
                        End If
                        If Log_Date_End > Nothing AndAlso Log_Time_End_MN >= 0 AndAlso Log_Date_End.Minute = i Then
                            sethr = True
                        End If
                        smdrp.AddItem(Format(i, "00"), i.ToString, ssthr)
                        emdrp.AddItem(Format(i, "00"), i.ToString, sethr)
                    Next
                    tslstb.Append(shdrp.Build)
                    tslstb.Append("&nbsp&nbsp")
                    tslstb.Append(smdrp.Build)
                    tslstb.Append("<br>")
                    tslstb.Append(ehdrp.Build)
                    tslstb.Append("&nbsp&nbsp")
                    tslstb.Append(emdrp.Build)
                    tslstb.Append("</td>")

                    'PRIORITY
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    Dim prildp As New clsJQuery.jqDropList("dl_priority", PAGE_NAME, False)
                    ' Each distinct priority is parsed with Val and labelled through
                    ' GetPriorityLabel. Only a positive priority equal to Log_Priority is
                    ' preselected.
                    Dim allpri As String() = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Priority)
                    If allpri IsNot Nothing AndAlso allpri.Length > 0 Then
                        Dim allitem(allpri.Length) As HomeSeerAPI.Pair
                        allitem(0).Name = ""
                        allitem(0).Value = ""
                        For i As Integer = 0 To allpri.Length - 1
                            Dim ssl As Boolean = False
                            Dim prival As Integer = Val(allpri(i).Trim)
                            If prival > 0 AndAlso prival = Log_Priority Then ssl = True
                            prildp.AddItem(GetPriorityLabel(prival), prival.ToString, ssl)
                        Next
                    End If
                    tslstb.Append(prildp.Build)
                    tslstb.Append("<br>")
                    Dim prilck As New clsJQuery.jqCheckBox("cb_priority_records", "Ignore Priority", PAGE_NAME, True, False)
                    ' Posted as cb_priority_records. On Apply, Log_Show_NoPri is set from it.
                    prilck.checked = Log_Show_NoPri
                    tslstb.Append(prilck.Build)
                    tslstb.Append("</td>")

                    'ERROR CODE     WHEN POPULATED FIND OUT ALL THE UNIQUE CODES AND POPULATE
                    tslstb.Append(HTML_StartCell("tablecolumn", 1))
                    Dim errdrpl As New clsJQuery.jqDropList("dl_errorcode", PAGE_NAME, False)
                    ' Each distinct error code is offered with its raw string as the value. On
                    ' Apply it goes through Convert.ToInt32, so a non-numeric code string is
                    ' stored as -1.
                    Dim allerr As String() = HSDBLog.GetLog_Unique(AlvoTra.LogDatabase.enumGetLogUnique.Error_Code)
                    If allerr IsNot Nothing AndAlso allerr.Length > 0 Then
                        For i As Integer = 0 To allerr.Length - 1
                            Dim ssl As Boolean = False
                            Dim errnum As Integer = Val(allerr(i))
                            If Log_ErrorCode > 0 AndAlso errnum = Log_ErrorCode Then ssl = True
                            errdrpl.AddItem(allerr(i), allerr(i), ssl)
                        Next
                    End If
                    tslstb.Append(errdrpl.Build)
                    tslstb.Append("</td>")
                    tslstb.Append("</tr>" & vbCrLf)
                    tslstb.Append(HTML_StartRow())
                    tslstb.Append(HTML_StartCell("tablecell", 6, Classes.HTML_Align.ALIGN_CENTER))

                    'APPLY BUTTON
                    Dim but_apply As New clsJQuery.jqButton("but_search", "Apply", PAGE_NAME, True)
                    but_apply.toolTip = "Apply custom filter."
                    tslstb.Append(but_apply.Build)
                    'RESET BUTTON
                    tslstb.Append("&nbsp&nbsp")
                    Dim but_reset As New clsJQuery.jqButton("but_clear_filter", "Reset", PAGE_NAME, True)
                    but_reset.toolTip = "Clear custom filter and show all entries from current session."
                    tslstb.Append(but_reset.Build)
                    'CLEAR VIEW BUTTON
                    Dim but_clearview As New clsJQuery.jqButton("but_clear_view", "Clear View", PAGE_NAME, False)
                    but_clearview.toolTip = "Clear custom filter and show entries starting now."
                    tslstb.Append(but_clearview.Build)
                    'SPACE
                    tslstb.Append("&nbsp&nbsp")
                    'FROM
                    Dim fromcb As New clsJQuery.jqCheckBox("cb_show_from", "Show Source Thread", PAGE_NAME, True, False)
                    fromcb.checked = Log_Show_From
                    tslstb.Append(fromcb.Build)
                    tslstb.Append("</td>")
                    tslstb.Append("</tr>" & vbCrLf)
                    tslstb.Append("</table>" & vbCrLf)

                    tabsld.tab.AddContent(tslstb.ToString)

                    ' give the tab a unique name so we can get it's open or close state via an http query
                    tabsld.tab.name = "filter"

                    ' The tab title shows whether the stored filter differs from the startup
                    ' defaults.
                    If FilterSet() Then ' Customer filter selected
                        tabsld.tab.tabName.Unselected = "Filter (Enabled)"
                        tabsld.tab.tabName.Selected = "Filter (Enabled)"
                    Else
                        tabsld.tab.tabName.Unselected = "Filter"
                        tabsld.tab.tabName.Selected = "Filter"
                    End If
                    stb.Append(tabsld.Build)

                    stb.Append(FormEnd)
                    stb.Append("<br>")
                End If

                Dim tablestb As New StringBuilder
                tablestb.Append(HTML_StartTable(1, 0, , , "full_width_table"))
                tablestb.Append(HTML_StartRow())
                tablestb.Append(HTML_StartCell("", 1, Classes.HTML_Align.ALIGN_CENTER))
                Dim autoupd As New clsJQuery.jqCheckBox("cb_auto_update", "Auto Update", PAGE_NAME, True, False)
                autoupd.checked = Log_Auto_Update
                tablestb.Append(autoupd.Build)
                tablestb.Append("&nbsp&nbsp")
                Dim refreshButton As New clsJQuery.jqButton("but_refresh", "Refresh", PAGE_NAME, False)
                ' While auto update reloads the page, the manual Refresh button is disabled.
                If Log_Auto_Update Then refreshButton.enabled = False
                tablestb.Append(refreshButton.Build)
                tablestb.Append("</td>")

                tablestb.Append(HTML_StartCell("", 1, Classes.HTML_Align.ALIGN_LEFT))
                Dim settingsButton As New clsJQuery.jqButton("Settings", "", PAGE_NAME, False)
                settingsButton.imagePathNormal = "images/HomeSeer/ui/settings.png"
                settingsButton.imagePathPressed = "images/HomeSeer/ui/settings.png"
                settingsButton.toolTip = "Log settings"
                tablestb.Append(settingsButton.Build)
                tablestb.Append("</td>")

                tablestb.Append("</tr>" & vbCrLf)
                tablestb.Append("</table>" & vbCrLf)
                stb.Append(tablestb.ToString)
                stb.Append("<br>")

                stb.Append(HTML_StartTable(0, 0, , , "full_width_table"))
                stb.Append(HTML_StartRow & vbCrLf)
                ' The Date/Time header cell takes the short or the long date class, following
                ' gLogShortTime.
                If gLogShortTime Then
                    stb.Append(HTML_StartCell("LogDateTime0 LogDateShort", 1, Classes.HTML_Align.ALIGN_CENTER) & vbCrLf)
                Else
                    stb.Append(HTML_StartCell("LogDateTime0 LogDateLong", 1, Classes.HTML_Align.ALIGN_CENTER) & vbCrLf)
                End If

                stb.Append("<b>Date/Time</b>")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("LogPri0", 1, Classes.HTML_Align.ALIGN_CENTER) & vbCrLf)
                stb.Append("<b>Pri</b>")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("LogType0", 3, Classes.HTML_Align.ALIGN_CENTER) & vbCrLf)
                stb.Append("<b>Type/Error</b>")
                stb.Append("</td>")
                stb.Append(HTML_StartCell("LogEntry0", 8, Classes.HTML_Align.ALIGN_CENTER) & vbCrLf)
                stb.Append("<b>Message/Source</b>")
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)

                ' This div id is the one that the update_log branch of postBackProc replaces with
                ' a fresh panel.
                stb.Append(DivStart("logentriesdiv", ""))
                stb.Append(BuildLogPanel)
                stb.Append(DivEnd)

                ' Read after the panel is built, so the poller starts from the last log id at
                ' render time.
                LastLogIDFetched = HSDBLog.GetLogLastID

                'hidden elements used for auto update - auto update will post to EventLog with the action of "update_log" 
                'to update the log_id_hidden value and get any new log data on the server it will return the new 
                'log_id in a div element named 'log_id_hidden' so this is replaced in the next post
                If Log_Auto_Update Then
                    stb.Append("<div id='lastlogid_div' style='display: none;'>")
                    stb.Append("lastlogid=" & LastLogIDFetched.ToString & "&action=update_log")
                    stb.Append(DivEnd & vbCrLf)

                    ' The handler posts the div text as its body. For example, with
                    ' LastLogIDFetched at 4821 it posts "lastlogid=4821&action=update_log".
                    stb.Append(AddAjaxHandlerPost("$('#lastlogid_div').text()", PAGE_NAME))
                End If
            Else 'log is disabled
                stb.Append("Log is currently disabled, enable in setup.")
            End If

            stb.Append(clsPageBuilder.DivEnd)
            AddBody(stb.ToString)
            Return BuildPage()
        Catch ex As Exception
            ' Any build error is written to the monitor, and the literal text "error" is returned
            ' instead of a page.
            WriteMon("Error", "Building page: " & ex.Message)
            Return "error"
        End Try
    End Function
    ''' <summary>
    ''' Fetches up to 1000 entries from the current filtered start index and wraps them in the
    ''' logentries scrolling region. It records that start for the current page index, then appends
    ''' the entry count and a paging form. The form's hidden fields and buttons drive the page_next
    ''' and page_previous posts.
    ''' </summary>
    Private Function BuildLogPanel() As String
        Dim stb As New System.Text.StringBuilder
        Dim tscroll As New Scheduler.clsJQuery.jqScrollingRegion("logentries")
        tscroll.className = "scroll-pane-log"
        tscroll.width = 300
        Try
            ' A start of 0 or below becomes -1 before the fetch. That -1 is also what gets
            ' recorded for the page below, so a later Previous to this page loads -1, and
            ' postBackProc floors it back to 0.
            If Log_Page_Filtered_Start_Index <= 0 Then Log_Page_Filtered_Start_Index = -1
            ' 1000 entries per fetch, the same step page_next adds to Log_Page_Index.
            tscroll.content = gLogSystem.GetLogHTML(Not gLogOrderBottom, False, Log_Page_Filtered_Start_Index, -1, False, 1000)

            'add the page_index_filtered_start to the collection
            Try
                ' Only the first visit to a page index is recorded. A later visit with a different
                ' start does not replace it, and errors here are ignored.
                If Log_Page_Start_Col.ContainsKey(Log_Page_Index) = False Then
                    Log_Page_Start_Col.Add(Log_Page_Index, Log_Page_Filtered_Start_Index)
                End If
            Catch ex As Exception
            End Try
            stb.Append(tscroll.Build)

            stb.Append(HTML_StartTable(0, 0, , , "full_width_table"))
            stb.Append(HTML_StartRow & vbCrLf)
            stb.Append(HTML_StartCell("", 1, Classes.HTML_Align.ALIGN_LEFT) & vbCrLf)
            stb.Append("<b>" & Log_Page_Filtered_Last_Index.ToString & " log entries, displaying entries from " & Log_Page_Index.ToString)
            stb.Append("&nbsp&nbsp")
            stb.Append(FormStart("pageform", "pageform", "Post"))
            'hidden elements used for next/prev buttons - clients will post back with the index of the corresponding log from entry, to get more data
            stb.Append(AddHidden("log_page_index", Log_Page_Index.ToString))
            'Put a Previous Page button only when Log_Page_Index > 0:
            If Log_Page_Index > 0 Then
                stb.Append(AddHidden("id_start", Log_Page_Filtered_Start_Index.ToString))
                'add previous button
                Dim prevButton As New clsJQuery.jqButton("page_previous", "<-", PAGE_NAME, True)
                prevButton.toolTip = "Previous Page"
                stb.Append("&nbsp&nbsp")
                stb.Append(prevButton.Build)
            End If
            'Put a Next Page button only when Log_Page_Filtered_Last_Index > 1000:
            If Log_Page_Filtered_Last_Index > 1000 Then
                stb.Append(AddHidden("id_end", GetLogHTML_LastID.ToString))
                'add next button
                Dim nextButton As New clsJQuery.jqButton("page_next", "->", PAGE_NAME, True)
                nextButton.toolTip = "Next Page"
                stb.Append(nextButton.Build)
            End If
            stb.Append(FormEnd)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append("</table>" & vbCrLf)
        Catch ex As Exception
            ' Errors are written with their stack trace, and whatever HTML was built so far is
            ' still returned.
            WriteMon("Error", "Displaying log entries: " & ex.Message & "->" & ex.StackTrace)
        End Try
        Return stb.ToString
    End Function
End Class

End Namespace
