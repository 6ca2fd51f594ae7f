Imports Scheduler
Imports System.Web

Namespace SyvoNia
Partial Class Web_Server

    Private Sub handle_script(ByRef state As Scheduler.StateObject, ByRef lnk As String, ByRef send_header As Boolean)
        Dim path As String
        Dim i As Integer = 0
        Dim file_str As String
        Dim sc As MSScriptControl.ScriptControl = Nothing
        Dim resp As response
        Dim req As request
        Dim svr As Server
        Dim script_str As String = ""
        Dim j As Integer
        Dim l As Integer
        Dim exp As String = ""
        Dim prefix As String = ""
        Dim suffix As String = ""
        Dim script_path As String = ""
        Dim lang As String = ""
        Dim ft As Short
        Dim RunScript As New clsRunScript
        Dim tmpstr As String = ""

        If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
            fDEBUG_TRACE("Enter handle_script->Script: " & lnk)
        End If
        tmpstr = lnk
        If tmpstr.Contains("?") Then
            Dim sString = Mid(tmpstr, tmpstr.IndexOf("?") + 2)
            tmpstr = tmpstr.Substring(0, tmpstr.IndexOf("?"))
        End If


        i = InStr(1, tmpstr, ".")

        path = gExePath & "\html\" & Mid(tmpstr, 2, i + 2)
        path = HttpUtility.UrlDecode(path, WebEncoding)
        If Not IsUnderFolder(path, gExePath & "\html\") Then
            tcp_start_send(state, "HTTP/1.0 404 Not Found" & vbNewLine & vbNewLine, True)
            fDEBUG_TRACE("Exit handle_script->Script: " & lnk)
            Exit Sub
        End If
        state.redirect = ""
        state.end_processing = False
        state.content_type = "text/html" ' default content type

        file_str = TextFileToString(path, True, ft, False)
        If ft = 404 Then
            tcp_start_send(state, file_str, True)
        Else
            If InStr(1, LCase(tmpstr), ".vbs") <> 0 Or (InStr(1, file_str, "<%") = 0) Or (InStr(1, LCase(tmpstr), ".vbh") <> 0) Then
                RunScript._name = path
                RunScript._parm1 = tmpstr
                RunScript._func = "main"
                RunScript._state = state
                RunScript._allow_ui = False
                RunScript._timeout = -1
                RunScript.RunHSScript()


            Else

                If CBool(gDebug And DEBUG_SCRIPTS) Then
                    WriteDebugLog("Running ASP: " & path & " Timer: " & VBTimer.ToString, DEBUG_SCRIPTS, False, False, False, False, False)
                End If
                Try

                    script_path = System.IO.Path.GetDirectoryName(path)
                    lang = "vbscript"
                    file_str = HandleIncludes(file_str, script_path, lang)
                    sc = GetScriptingEngine("ASP script")
                    sc.Language = lang
                    sc.AllowUI = False
                    sc.Timeout = -1
                    sc.AddObject("hs", hsiface, False)
                    resp = New response
                    resp.state = state
                    resp.Cookies.state = state
                    sc.AddObject("Response", resp, False)
                    req = Nothing
                    req = New request
                    InitReqObj(req, state, path)
                    sc.AddObject("Request", req, False)
                    svr = New Server
                    sc.AddObject("Server", svr, False)
                Catch ex As Exception
                    WriteMon("Error", "Processing ASP page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    state.end_processing = True
                End Try
                ' reformat any <%= string1 & string2 %>
                Do
                    If state.end_processing Then Exit Do
                    i = InStr(file_str, "<%")
                    j = 1
                    l = 1
                    suffix = "%>"
                    If i = 0 Then
                        ' done check content type
                        If send_header AndAlso state.content_type <> "" Then
                            tcpsend_header(state, state.content_type)
                            state.content_type = ""
                        End If
                        tcp_start_send(state, file_str, False)
                        Exit Do
                    Else
                        prefix = Left(file_str, i - 1)
                        If prefix <> "" Then
                            If send_header AndAlso state.content_type <> "" Then
                                tcpsend_header(state, state.content_type)
                                state.content_type = ""
                            End If
                            tcp_start_send(state, prefix, False)
                        End If
                        file_str = Right(file_str, Len(file_str) - i - j)
                        i = InStr(file_str, suffix)
                        If i = 0 Then
                            If send_header AndAlso state.content_type <> "" Then
                                tcpsend_header(state, "text/html")
                                state.content_type = ""
                            End If
                            tcp_start_send(state, "<br><br>Error unmatched " & suffix & "in: " & path & "<br><br>" & file_str, False)
                            Exit Do
                        Else
                            script_str = Left(file_str, i - 1)
                            file_str = Right(file_str, Len(file_str) - i - l)
                            script_str = Replace(script_str, "Server.Createobject", "CreateObject")
                            script_str = Replace(script_str, "server.createobject", "CreateObject")
                            script_str = Replace(script_str, "Server.createobject", "CreateObject")
                            script_str = Replace(script_str, "server.Createobject", "CreateObject")

                            script_str = Replace(script_str, "Request.QueryString(", "Request.QueryString.Item(")
                            script_str = Replace(script_str, "request.querystring(", "Request.QueryString.Item(")
                            script_str = Replace(script_str, "Request.querystring(", "Request.QueryString.Item(")
                            script_str = Replace(script_str, "request.QueryString(", "Request.QueryString.Item(")
                            script_str = Replace(script_str, "Request.Querystring(", "Request.QueryString.Item(")

                            script_str = Replace(script_str, "Request.Form(", "Request.Form.Item(")
                            script_str = Replace(script_str, "request.form(", "Request.Form.Item(")
                            script_str = Replace(script_str, "Request.form(", "Request.Form.Item(")
                            script_str = Replace(script_str, "request.Form(", "Request.Form.Item(")

                            script_str = Replace(script_str, "Request.Cookie(", "Request.Cookie.Item(")
                            script_str = Replace(script_str, "request.cookie(", "Request.Cookie.Item(")
                            script_str = Replace(script_str, "Request.cookie(", "Request.Cookie.Item(")
                            script_str = Replace(script_str, "request.Cookie(", "Request.Cookie.Item(")

                            script_str = script_str.TrimStart
                            If script_str.StartsWith("=") Then
                                script_str = " " & script_str.Substring(1)
                                script_str = "response.write Cstr(" & script_str & ")"
                            End If
                            Try
                                sc.ExecuteStatement(script_str)
                            Catch ex As Exception
                                If CBool(gDebug And DEBUG_SCRIPTS) Then
                                    WriteDebugLog("ASP error: " & ex.Message & " " & script_str, DEBUG_SCRIPTS, False, False, False, False, False)
                                End If
                                If send_header AndAlso state.content_type <> "" Then
                                    tcpsend_header(state, "text/html")
                                    state.content_type = ""
                                End If
                                exp = FindLine(script_str, sc.Error.Line)
                                tcp_start_send(state, "<pre><br><br>Script error: " & ex.Message & "<br><br>" & exp & "<br>" & FindLine(script_str, sc.Error.Line + 1) & "</pre>", False)
                                Exit Do
                            End Try
                        End If
                    End If
                Loop Until Not (state.redirect = "" AndAlso file_str <> "")
            End If
            If state.redirect <> "" Then
                If CBool(gDebug And DEBUG_SCRIPTS) Then
                    WriteDebugLog("Redirecting page to: " & state.redirect & " Timer: " & VBTimer.ToString, DEBUG_SCRIPTS, False, False, False, False, False)
                End If
                If send_header AndAlso state.content_type = "" Then ' the page already sent its headers
                    tcp_start_send(state, "<html><head><META HTTP-EQUIV=REFRESH CONTENT=""0;URL=" & state.redirect & """></head><body></body></html>", True)
                Else
                    TCPSendRedirect(state, state.redirect)
                End If
            Else
                If send_header Then ' for cases where headers were sent by the script
                    tcp_start_send(state, " ", True)
                End If
            End If
            If CBool(gDebug And DEBUG_SCRIPTS) Then
                WriteDebugLog("Finished running ASP: " & path & " Timer: " & VBTimer.ToString, DEBUG_SCRIPTS, False, False, False, False, False)
            End If
            state.content_type = ""
        End If
        sc = Nothing
        fDEBUG_TRACE("Exit handle_script->Script: " & lnk)

    End Sub


    Private Function IsUnderFolder(ByVal filePath As String, ByVal baseFolder As String) As Boolean
        Try
            Dim basePath As String = System.IO.Path.GetFullPath(baseFolder)
            If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                basePath &= System.IO.Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = System.IO.Path.GetFullPath(filePath)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Public Sub InitReqObj(ByRef req As request, ByRef state As StateObject, ByRef Path As String)
        req.rem_ip = state.remoteip
        req.asp_path = Path
        req.state = state
        req.InitObjects()
    End Sub

    Public Sub SetContentType(ByRef state As StateObject, ByRef new_type As String)
        state.content_type = new_type
    End Sub

    Private Sub ServerPost(ByRef state As StateObject, ByRef data As String, ByRef post As String, ByRef authorized As Boolean)
        Dim hspi As Boolean = False
        Dim tmp_str As String
        Dim cPos, sPos As Integer
        Dim sTEmp As String
        Dim fExists As Boolean
        Dim sCmd As String = ""

        Dim got_filename As Boolean = False
        Dim varname As String = ""
        Dim ret As String

        Dim prt As HomeSeerAPI.Pair

        If String.IsNullOrEmpty(state.boundary) Then

            ' do not include any query string at the end of the URI for multipart/form-data posts
            cPos = InStr(1, post, "?")
            If cPos <> 0 Then
                sPos = InStr(cPos, post, " ")
                If sPos <> 0 Then
                    sCmd = Mid(post, cPos + 1, sPos - cPos - 1)
                Else
                    sCmd = Mid(post, cPos + 1)
                End If
                If InStr(1, sCmd, "=") = 0 Then sCmd = ""
            End If
            If sCmd <> "" Then
                data = sCmd & "&" & data
            End If
        End If

        GetFormData(data, state)
        sTEmp = post.Split(CChar(" "))(1)
        If sTEmp.Contains("?") Then
            sTEmp = sTEmp.Substring(0, sTEmp.IndexOf("?"))
        End If

        If InStr(UCase(sTEmp), ".ASPX") <> 0 Or InStr(UCase(sTEmp), ".AXD") <> 0 Or InStr(UCase(sTEmp), ".ASMX") <> 0 Then
            If String.IsNullOrEmpty(state.boundary) Then

                ' do not include any query string at the end of the URI for multipart/form-data posts
                cPos = InStr(1, post, "?")
                If cPos <> 0 Then
                    sPos = InStr(cPos, post, " ")
                    If sPos <> 0 Then
                        sCmd = Mid(post, cPos + 1, sPos - cPos - 1)
                    Else
                        sCmd = Mid(post, cPos + 1)
                    End If
                    If InStr(1, sCmd, "=") = 0 Then sCmd = ""
                End If
                If sCmd <> "" AndAlso Not data.StartsWith(sCmd & "&") Then
                    data = sCmd & "&" & data
                End If
            End If
            If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                fDEBUG_SERVER("Post: Calling ASP.NET Handler: " & sTEmp)
            End If
            handle_aspnet(state, sTEmp, data, "POST")
            state.lPairs = 0
            Exit Sub
        End If
        Dim PageName As String = sTEmp.Substring(1)
        Dim Page As Scheduler.PageBuilderAndMenu.clsPageBuilder = Nothing

        'This is to add the ability to ref an html page directly within HS
        'Basically we add these pages dynamically and set a name to reference
        'them by.....how about their filename
        If PageName.EndsWith(".html") Then
            state.htmlpage = PageName
            PageName = "default"
        End If


        Page = Scheduler.PageBuilderAndMenu.clsPageBuilder.findRegisteredPage(PageName)

        If Not Page Is Nothing Then
            Page.PageUserName = state.UserName
            Dim FileName As String = ""

            'Do not escape the data as it will be done in the modern UI HTTPClient

            'the special ui file upload thing 
            If post.Contains("qqfile") Then
                FileName = post.Substring(post.IndexOf("qqfile"))
                got_filename = True
            Else
                For Each prt In state.tPair
                    If prt.Name.StartsWith("qqfile") Then
                        FileName = prt.Name.Substring(prt.Name.IndexOf("filename"))
                        data = prt.Value
                        got_filename = True
                    End If
                Next
            End If

            If got_filename Then


                Try
                    Dim cw As Specialized.NameValueCollection

                    FileName = FileName.Substring(FileName.IndexOf("=") + 1)
                    If FileName.IndexOf(" ") <> -1 Then FileName = FileName.Substring(0, FileName.IndexOf(" "))

                    'Step 1 --> Write the file to the hd
                    Dim tmpfile As String = FixPath(gExePath & "/temp/tempfile" & tempfilenumber.ToString)
                    tempfilenumber += 1
                    varname = post
                    If post.Contains("?") Then
                        varname = post.Substring(post.IndexOf("?") + 1)
                    End If
                    If varname.Contains(" ") Then
                        varname = varname.Substring(0, varname.IndexOf(" "))
                    End If
                    cw = HttpUtility.ParseQueryString(varname)
                    varname = cw.Item("id")
                    cw.Remove("id")

                    'write the buffer
                    If state.post_array IsNot Nothing Then
                        AppendAllBytes(FixPath(gExePath & "\Temp\post" & state.file_index.ToString()), state.post_array)
                        state.post_array = Nothing
                        state.post_array = New Byte() {}
                        state.post_data.Clear()
                    End If

                    cw.Add(varname & "_Status", "success")
                    cw.Add(varname & "_Temp_File", FixPath(gExePath & "\Temp\post" & state.file_index.ToString))
                    cw.Add(varname & "_Original_File", FileName)

                    ret = String.Join("&", Array.ConvertAll(cw.AllKeys, Function(k) String.Format("{0}={1}", k, HttpUtility.UrlEncode(cw(k)))))
                    ret = ret.Replace("_ID598385", "")

                    tcpsend_data(state, Page.postBackProc(state, ret), "text/html")
                    Exit Sub

                Catch ex As Exception

                    WriteMon("Error", "Processing upload file from web page: " & ex.Message & "->" & ex.StackTrace, "", 0, "HomeSeer", 0, True, 0, 0)


                End Try

            End If

            'delete the optional unique ID from the data
            data = data.Replace("_ID598385", "")

            state.Link = sTEmp

            tmp_str = ""


            SyncLock postbackLock
                tmp_str = Page.postBackProc(state, data)
            End SyncLock

            tcpsend_data(state, tmp_str, "text/html")

        Else

            Dim plugin_name As String = ""
            Dim data_str As String = ""

            Try
                plugin_name = sTEmp.Split(CChar("/"))(1)
                data_str = sTEmp.Substring(plugin_name.Length + 2)
            Catch ex As Exception

            End Try

            If plugin_name <> "" Then
                Dim hspiobj As HomeSeer.PluginSdk.IPlugin = Nothing
                Try
                    Dim hspimain2 As ModernPluginHolder = gHSPI.GetV2PluginByID(plugin_name)
                    If hspimain2 IsNot Nothing Then
                        hspiobj = CType(hspimain2.GetInterface, HomeSeer.PluginSdk.IPlugin)
                        If hspiobj IsNot Nothing Then
                            Dim err As String
                            Try
                                err = hspiobj.PostBackProc(data_str, data, state.UserName, state.UserRights)
                            Catch ex As Exception
                                err = PluginPostBackError(plugin_name, data_str, ex)
                            End Try
                            tcpsend_data(state, err, "text/html")
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If

            For idx As Integer = 0 To state.lPairs - 1
                If state.tPair(idx).Name.Trim.ToLower().Equals("ref_page") Then
                    sTEmp = state.tPair(idx).Value.Trim
                    If sTEmp.EndsWith(vbLf) Then
                        sTEmp = sTEmp.TrimEnd(CChar(vbLf)) ' Patch WEB-0001026
                    End If
                    If sTEmp.EndsWith(vbCr) Then
                        sTEmp = sTEmp.TrimEnd(CChar(vbCr))
                    Else
                        Exit For
                    End If

                    Exit For
                Else
                    If state.tPair(idx).Name.ToLower.Contains("ref_page") Then
                        If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                            fDEBUG_SERVER("Possible ref page problem: Name/Value=[" & state.tPair(idx).Name & "/" & state.tPair(idx).Value & "]")
                        End If
                        WriteMon("Warning", "Possible web server page decoding error for page reference: [" & state.tPair(idx).Name & "/" & state.tPair(idx).Value & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                    End If
                End If

            Next

            For idx As Integer = 0 To state.lPairs - 1
                If state.tPair(idx).Name = "bookmark" Then
                    state.DevBookmark = CInt(Val(state.tPair(idx).Value))
                    Exit For
                End If
            Next

            state.hdrs = New Collection
            tmp_str = ""

            If sTEmp Is Nothing Then
                sTEmp = ""
            End If

            If sTEmp.Trim <> "" Then

                If sTEmp.StartsWith("/") Or sTEmp.StartsWith("\") Then sTEmp = Mid(sTEmp, 2)

                If Not (authorized) Then
                    ret = "HTTP/1.0 401 " & vbNewLine
                    ret = ret & "WWW-Authenticate: Basic realm=""HomeSeer" & gLcnt.ToString & """" & vbNewLine
                    ret = ret & vbNewLine
                    state.disconnect = 1
                    Send(state, ret)
                    state.lPairs = 0
                    Exit Sub
                End If

                fExists = False

                'It really bugs me displaying an error if the user backs up in history
                'This may not be the correct fix, but I believe it is the right direction
                Try
                    ServerPost_BigCaseStatement(sTEmp, state, fExists)
                Catch outerEx As Exception

                End Try

                state.DevBookmark = 0

                If fExists = False Then ServerPost_CheckRegLinks(sTEmp, fExists, data, state)
                If fExists = False Then ServerPost_CheckConfigLinks(sTEmp, fExists, data, state)

                If fExists Then Exit Sub

            End If
            fExists = True
            cPos = InStr(1, post.ToLower, ".asp") + InStr(1, post.ToLower, ".ash")
            If cPos = 0 Then cPos = InStr(1, post.ToLower, ".vbs") + InStr(1, post.ToLower, ".vbh")
            If cPos <> 0 Then
                cPos = InStr(6, post, " ")
                If cPos <> 0 Then
                    tmp_str = Mid(post, 6, cPos - 6)
                Else
                    tmp_str = Mid(post, 1, cPos + 3)
                    cPos = InStr(1, tmp_str, "/")
                    tmp_str = Mid(tmp_str, cPos)
                End If

                handle_script(state, tmp_str, True)

                state.lPairs = 0
                Exit Sub
            Else '  not executable 
                If fExists Then

                    If hspi Then
                        tcpsend_data(state, "ok", "text/html")
                    Else
                        If gLastPage = "/" Then gLastPage = gLastPage & gCustomPageFile1
                        TCPSendFile(state, gLastPage, False, False)
                    End If

                Else '  not valid file...return indication
                    If hspi Then
                        tcpsend_data(state, "ok", "text/html")
                    Else
                        tcpsend_data(state, "<BODY> Unknown post/put request, data is " & data & " Page: " & sTEmp & "</BODY>", "text/html")
                    End If
                End If
                state.lPairs = 0
            End If
        End If
    End Sub


    Private Sub ServerPost_CheckConfigLinks(ByRef page As String, ByRef page_handled As Boolean, ByRef data As String, ByRef state As Scheduler.StateObject)
        Dim p As DictionaryEntry
        Dim wpd As RegLinks
        Dim ipagename As String = ""
        Dim tPage As String = ""
        Dim li As IDictionaryEnumerator
        Dim tmpPage As String = ""

        On Error Resume Next

        li = gRegConfLinks.GetEnumerator()
        While (li.MoveNext())
            p = DirectCast(li.Current, DictionaryEntry)
            wpd = CType(p.Value, RegLinks)
            If Not wpd Is Nothing Then
                Err.Clear()
                ipagename = wpd.wpdObj.link
                If Err.Number = 0 Then
                    'its a valid page
                    If page = ipagename Then
                        page_handled = True
                        tPage = ""
                        If Not CheckUserAccess(USER_GUEST) Then tPage = gHSPI.PagePut(wpd.wpdObj.plugInName, data)
                        If tPage Is Nothing Then tPage = ""
                        If tPage.ToUpper.Contains("HTTP/1.0") Or tPage.ToUpper.Contains("HTTP/1.1") Then
                            If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                fDEBUG_SERVER("tcp_post->(ConfLinks)Returning RAW plug-in PagePut: " & ipagename)
                            End If
                            tcp_start_send(state, tPage, True)
                            Exit While
                        ElseIf Len(tPage) > 0 Then
                            If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                fDEBUG_SERVER("tcp_post->(ConfLinks)Returning plug-in PagePut data: " & ipagename)
                            End If
                            Dim tmp_page As New Scheduler.PageBuilderAndMenu.clsPageBuilder("temp")
                            tmp_page.reset()
                            tmp_page.AddBody(tmp_page.AddTitleBar(wpd.wpdObj.page_title, "", False) & tPage)
                            tcpsend_data(state, tmp_page.BuildPage(), "text/html")
                            Exit While
                        Else
                            tmpPage = gHSPI.GenPage(wpd.wpdObj.plugInName, gLastPage)
                            If tmpPage Is Nothing Then tmpPage = ""
                            If tmpPage.ToUpper.Contains("HTTP/1.0") Or tmpPage.ToUpper.Contains("HTTP/1.1") Then
                                If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                    fDEBUG_SERVER("tcp_post->(ConfLinks)Empty PagePut Return, Returning plug-in GenPage data RAW: " & ipagename)
                                End If
                                tcpsend_data(state, tmpPage, "text/html")
                                Exit While
                            Else
                                If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                    fDEBUG_SERVER("tcp_post->(ConfLinks)Empty PagePut Return, Returning plug-in GenPage data COOKED: " & ipagename)
                                End If
                                Dim tmp_page As New Scheduler.PageBuilderAndMenu.clsPageBuilder("temp")
                                tmp_page.reset()
                                tmp_page.AddBody(tmp_page.AddTitleBar(wpd.wpdObj.page_title, "", False) & tmpPage)
                                tcpsend_data(state, tmp_page.BuildPage(), "text/html")
                                Exit While
                            End If
                        End If
                    End If
                End If
            End If
        End While
    End Sub


End Class
End Namespace
