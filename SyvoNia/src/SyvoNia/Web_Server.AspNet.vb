' Serves web requests that are not plain files: links registered by plug-ins, server-side includes
' in HTML templates, and pages run through a hosted ASP.NET runtime.
' ServerRead_Handle_Registered_Links matches a request path against two registries of plug-in
' links and sends the plug-in's output as a raw response, a file, or a page wrapped in a title.
' HandleIncludes expands include comments over up to ten nested passes and strips a page directive
' while reporting its language. handle_aspnet builds the shared ASP.NET host through
' CreateASPNETHost on first use, then feeds each request to that single cached host one at a time,
' locking it and waiting while it is busy.
Imports Scheduler
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports HomeSeerAPI
Imports System.Collections.Generic
Imports System.Security.Cryptography.X509Certificates
Imports ASPHost
Imports HSCF.Communication.ScsServices.Service
Imports PluginSdk.Logging

Namespace SyvoNia
Partial Friend Class Web_Server

    ''' <summary>
    ''' Sets link_handled when any registered link matches, and callers read it back through ByRef;
    ''' lnk is also rewritten in place by the unescape below, so the caller sees the decoded path.
    ''' </summary>
    Private Sub ServerRead_Handle_Registered_Links(ByRef state As StateObject, ByRef link_handled As Boolean, ByRef lnk As String)
        Dim cl As String = ""
        Dim rl As RegLinks
        Dim temp_st As String = ""
        If (Scheduler.Global_Vars2.gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
            fDEBUG_SERVER("tcpserver_Read->Checking Registered Links for " & lnk)
        End If
        ' Decoding first lets a percent-encoded request such as "/my%20page" compare equal to a
        ' registered link "my page".
        lnk = System.Uri.UnescapeDataString(lnk)
        Try
            For cnt = 0 To gRegLinks.Count - 1
                If gRegLinks(cnt) IsNot Nothing Then
                    rl = gRegLinks(cnt)
                    Try
                        ' An entry whose page object can't give its link is skipped rather than
                        ' aborting the whole scan.
                        cl = rl.wpdObj.link
                    Catch ex As Exception
                        Continue For
                    End Try
                    ' Only the last path segment without the query is compared, so
                    ' "/plugins/status?x=1" becomes "status".
                    Dim lnk1 As String = lnk
                    If lnk1.Contains("?") Then
                        lnk1 = lnk1.Substring(0, lnk1.IndexOf("?"))
                    End If
                    If lnk1.Contains("/") Then
                        lnk1 = lnk1.Substring(lnk1.LastIndexOf("/") + 1)
                    End If
                    If cl = lnk1 Then
                        link_handled = True
                        ' Guest users get a title bar and an access message instead of the
                        ' plug-in's page, built with the page builder so it matches the site's
                        ' layout.
                        If CheckUserAccess(USER_GUEST) Then
                            'show access violation page
                            temp_st &= "<p><b>Guests are not authorized to access this feature</b></p>"
                            Dim pb As New Scheduler.PageBuilderAndMenu.clsPageBuilder("temp")
                            pb.reset()
                            pb.AddBody(pb.AddTitleBar(rl.wpdObj.page_title, "", False) & temp_st)
                            tcpsend_data(state, pb.BuildPage, "text/html")
                        ElseIf rl.wpdObj.IsJUI = True Then
                            ' this is a JUI Web Page
                            tcpsend_data(state, gHSPI.GenJUIPage(rl.wpdObj, state, lnk), "text/html")
                        Else
                            ' call the DLL and get the page and send it to the user
                            Try
                                ' A failing plug-in is logged and treated as if it returned
                                ' nothing, which falls through to an empty page with a title bar.
                                temp_st = gHSPI.GenPage(rl.wpdObj.plugInName, lnk)
                            Catch ex As Exception
                                WriteMon("Error", "Calling GenPage for plugin, link: " & lnk & " Error: " & ex.Message)
                            End Try
                            ' The plug-in's output decides how it is sent: text holding an HTTP
                            ' version string goes out as-is with no added header, text starting
                            ' with a backslash is taken as a file path, and anything else is
                            ' wrapped as a page body.
                            If temp_st Is Nothing Then temp_st = ""
                            '  if they are sending a raw formed page (header, content, etc), dont add any more to it (our header getting sent for example)
                            If (temp_st.ToUpper.Contains("HTTP/1.0") Or temp_st.ToUpper.Contains("HTTP/1.1")) Then
                                If (Scheduler.Global_Vars2.gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                    fDEBUG_SERVER("tcpserver_Read->Sending RAW page " & lnk)
                                End If
                                tcp_start_send(state, temp_st, True)
                            ElseIf temp_st.Trim.StartsWith("\") Then
                                ' its a file, not a page, send the file
                                If (Scheduler.Global_Vars2.gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                    fDEBUG_SERVER("tcpserver_Read->Sending file " & lnk)
                                End If
                                TCPSendFile(state, temp_st)
                            Else
                                ' add a header and footer and send the data to client
                                If (Scheduler.Global_Vars2.gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                    fDEBUG_SERVER("tcpserver_Read->Adding header/footer and sending to client " & lnk)
                                End If
                                Dim tpb As New Scheduler.PageBuilderAndMenu.clsPageBuilder("temp")
                                tpb.reset()
                                tpb.AddBody(tpb.AddTitleBar(rl.wpdObj.page_title, "", False) & temp_st)
                                tcpsend_data(state, tpb.BuildPage, "text/html")
                            End If
                        End If
                        ' Cleared so the next matching entry, if any, starts from an empty buffer.
                        temp_st = ""
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Error processing plug-in links for " & lnk & " requested by " & state.UserName & " from " & state.remoteip & ", " & ex.Message)
        End Try
        Try
            ' Configuration links are tried only when no ordinary registered link matched.
            If (link_handled = False) AndAlso (gRegConfLinks IsNot Nothing) AndAlso (gRegConfLinks.Count > 0) Then
                For Each de As DictionaryEntry In gRegConfLinks
                    rl = de.Value
                    ' The legacy Err object is cleared so the Err.Number check below only reflects
                    ' this entry.
                    Err.Clear()
                    Try
                        cl = rl.wpdObj.link
                    Catch ex As Exception
                        Continue For
                    End Try
                    If Err.Number = 0 Then
                        ' Here the whole path after the leading character is compared, not just
                        ' the last segment: for "/config?x=1" the "?" is at 8, tlen becomes 6 and
                        ' Mid yields "config"; without a query, "/config" has length 7 and gives
                        ' the same six characters.
                        Dim tlen As Integer = InStr(1, lnk, "?")
                        If tlen = 0 Then
                            tlen = Len(lnk) - 1
                        Else
                            tlen = tlen - 2
                        End If
                        If cl = Mid(lnk, 2, tlen) Then
                            link_handled = True
                            ' The guest page and wrapped pages here use Web_UI_Util's title and
                            ' footer rather than the page builder used for ordinary links.
                            If CheckUserAccess(USER_GUEST) = True Then
                                'show access violation page
                                temp_st = Web_UI_Util.PageTitle("", rl.wpdObj.page_title, state.UserName)
                                temp_st &= "<p><b>Guests are not authorized to access this feature</b></p>"
                                temp_st &= Web_UI_Util.PageFooter(False)
                                tcpsend_data(state, temp_st, "text/html")
                            Else
                                If (Scheduler.Global_Vars2.gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                    fDEBUG_SERVER("tcpserver_Read->get page from plugin " & lnk)
                                End If
                                ' call the DLL and get the page and send it to the user
                                Try
                                    temp_st = gHSPI.GenPage(rl.wpdObj.plugInName, lnk)
                                Catch ex As Exception
                                    WriteMon("Error", "Calling GenPage for plugin, link: " & lnk & " Error: " & ex.Message)
                                End Try
                                If temp_st Is Nothing Then temp_st = ""
                                '  if they are sending a raw formed page (header, content, etc), dont add any more to it (our header getting sent for example)
                                If (temp_st.ToUpper.Contains("HTTP/1.0") Or temp_st.ToUpper.Contains("HTTP/1.1")) Then
                                    If (Scheduler.Global_Vars2.gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                        fDEBUG_SERVER("tcpserver_Read->Sending RAW page " & lnk)
                                    End If
                                    tcp_start_send(state, temp_st, True)
                                ElseIf temp_st.Trim.StartsWith("\") Then
                                    ' its a file, not a page, send the file
                                    If (Scheduler.Global_Vars2.gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                        fDEBUG_SERVER("tcpserver_Read->Sending file " & lnk)
                                    End If
                                    TCPSendFile(state, temp_st)
                                Else
                                    ' add a header and footer and send the data to client
                                    If (Scheduler.Global_Vars2.gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                        fDEBUG_SERVER("tcpserver_Read->Adding header/footer and sending to client " & lnk)
                                    End If
                                    temp_st = Web_UI_Util.PageTitle("", rl.wpdObj.page_title, state.UserName) + temp_st
                                    temp_st &= Web_UI_Util.PageFooter(False)
                                    tcpsend_data(state, temp_st, "text/html")
                                End If
                            End If
                            temp_st = ""
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Error processing plug-in config links for " & lnk & " requested by " & state.UserName & " from " & state.remoteip & ", at:" & Erl().ToString & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns data with each comment containing INCLUDE replaced by the file it names, other
    ''' comments kept, and a "&lt;%@ ... %&gt;" directive removed; data itself is overwritten
    ''' between passes and lang receives the directive's value.
    ''' </summary>
    Private Function HandleIncludes(ByRef data As String, ByRef cpath As String, ByRef lang As String) As String
        'attempts to handle server side includes
        Dim start, finish As Integer
        Dim ret As String = ""
        Dim tmp As String = ""
        Dim fn As String = ""
        Dim start_pos As Integer
        Dim tdepth, fileErr As Short
        Dim tcont As String = ""
        ' Each outer pass expands one level; included files may hold includes of their own, so
        ' passes repeat until no "<!--#" remains or ten passes are done.
        Do
            start_pos = 1
            Do
                start = InStr(start_pos, data, "<!--")
                If start > 0 Then
                    ' Copies the text between the previous comment and this one unchanged.
                    ret &= Mid(data, start_pos, start - start_pos)
                Else
                    ' we dont appear to have an include, so add the rest of data to return string and break out
                    ret &= Mid(data, start_pos)
                    Exit Do
                End If
                finish = InStr(start, data, "-->")
                ' An unterminated "<!--" makes the routine give back the current input untouched,
                ' discarding anything expanded in this pass.
                If finish = 0 Then
                    ' either its not an include, or its not terminated properly (this is  not our include)
                    Return data ' <!-- this tag is not terminated, so its not in our format (and can't be handled)
                End If
                tmp = Mid(data, start, finish - start + 3)
                If InStr(1, UCase(tmp), "INCLUDE") Then
                    ' ok this is our include statement.. extract the file in quotes and add it to the data
                    ' get the next two offsets putting filename in between
                    Dim st1, ed1 As Integer
                    ' The file name is the text between the first two double quotes; with no
                    ' closing quote the include comment is dropped from the output.
                    st1 = InStr(1, tmp, """")
                    ed1 = InStr(st1 + 1, tmp, """")
                    If ed1 > st1 Then
                        fn = Mid(tmp, st1 + 1, ed1 - st1 - 1).Trim
                        ' A name containing ":" is used as an absolute path; otherwise FILE
                        ' resolves against cpath and VIRTUAL against the html folder, e.g. virtual
                        ' "menu.htm" becomes gExePath & "\html\menu.htm". With neither keyword the
                        ' name is used as given.
                        If InStr(1, fn, ":") = 0 Then
                            If InStr(1, UCase(tmp), "FILE") Then
                                fn = cpath & fn
                            ElseIf InStr(1, UCase(tmp), "VIRTUAL") Then
                                fn = gExePath & "\html\" & fn
                            End If
                        End If
                        ' The file's text replaces the whole comment in the output.
                        tcont = TextFileToString(fn, True, fileErr, False)
                        ret &= tcont
                    End If
                Else
                    '  not an include, but an embedded comment so put the comment back in the data stream
                    ret &= tmp
                End If
                ' Resumes scanning just past the "-->", whose three characters were already taken
                ' into tmp.
                start_pos = finish + 3
            Loop
            tdepth += 1
            If tdepth >= 10 Then Exit Do
            ' Only "<!--#" marks a further include; ordinary comments alone don't cause another
            ' pass.
            If (InStr(1, ret, "<!--#") = 0) Then Exit Do
            ' handle any includes in our include if it has another one
            data = ret
            ret = ""
        Loop
        ' remove the a page @ tag if there
        Dim ttag As Integer
        ttag = InStr(1, ret, "<%@")
        If ttag Then
            ' add any first part of text
            Dim td1 As String
            td1 = Left(ret, ttag - 1)
            finish = InStr(ttag, ret, "%>")
            If finish Then
                ' extract the tag itself and update the language if needed
                tmp = Mid(ret, ttag, finish - ttag - 1)
                ttag = InStr(1, tmp, "=")
                tmp = Right(tmp, Len(tmp) - ttag)
                lang = tmp
            End If
            ' add any last part of text (whats left)
            ret = td1 & Right(ret, Len(ret) - finish - 1)
        End If
        Return ret
    End Function

    Private Sub handle_aspnet(ByRef state As StateObject, ByRef lnk As String, ByRef query_data As String, ByVal action As String)
        Dim host1 As ASPHost.ASPRuntimeHost = Nothing
        Dim msg As String = ""
        Dim lnk_mod As String = ""
        Dim start As Integer
        Dim post_data As String = ""

        ' The flag is set before the host is built. CreateASPNETHost clears it when the host
        ' fails to start, and in that case this request is dropped.
        If Not ASPNetStarted Then
            ASPNetStarted = True
            WriteMon("Startup", "Creating ASP.NET application host...")
            gWebServer.CreateASPNETHost()
            WriteMon("Startup", "ASP.NET application host created")
            If Not ASPNetStarted Then Exit Sub
        End If
        Try
            ' Splits the request path at "?": "/page.aspx?id=3" gives lnk_mod "page.aspx" and
            ' post_data "id=3".
            lnk_mod = lnk
            If Mid(lnk_mod, 1, 1) = "/" Then lnk_mod = Mid(lnk_mod, 2)
            start = InStr(lnk_mod, "?")
            If start Then
                post_data = Mid(lnk_mod, start + 1)
                lnk_mod = Mid(lnk_mod, 1, start - 1)
            End If
            ' Every request uses the one cached host built by CreateASPNETHost.
            host1 = ASPHostsCache
        Catch ex As Exception
            WriteMon("Error", "Processing link in asp.net page " & ex.Message)
        End Try

        If state Is Nothing Then Console.WriteLine("state is nothing")
        ' These per-request fields are reset so values left by an earlier request on the same
        ' state don't carry over.
        state.redirect = "" ' reset redirect variable
        state.end_processing = False ' reset end_processing
        state.content_type = "text/html"
        Try
            If host1 Is Nothing Then Console.WriteLine("host1 is nothing")
            ' The lock serialises requests on the single host, and the sleep loop also waits until
            ' the host reports it has finished a previous request before its fields are
            ' overwritten.
            SyncLock host1
                Do
                    System.Threading.Thread.Sleep(1)
                Loop While host1.busy = True
                host1.skt = state.workSocket
                host1.action = action
                host1.username = state.UserName
                'add any headers
                host1.headers = New ArrayList
                host1.remote_ip = state.remoteip

                Dim temp As String = ""
                Dim tp As Integer
                Dim str1, str2 As String
                Dim tpos As Integer
                ' state.hdrs is read from index 1 to its count; tp is then reused for the colon
                ' position, which leaves the loop intact because a For loop's upper bound is
                ' evaluated once at entry.
                tp = state.hdrs.Count
                For tpos = 1 To tp
                    temp = state.hdrs(tpos)
                    tp = temp.IndexOf(":")
                    If tp > 0 Then
                        str1 = temp.Substring(0, tp).Trim
                        str2 = temp.Substring(tp + 1).Trim
                        host1.headers.Add(str1)
                        host1.headers.Add(str2)
                    End If
                Next


                ' The host receives the page path with backslashes, e.g. "sub/page.aspx" as
                ' "sub\page.aspx".
                lnk_mod = Replace(lnk_mod, "/", "\")

                Dim tpo As Integer
                ' Cuts off the rest of an HTTP request line, so "id=3 HTTP/1.1" becomes "id=3".
                tpo = query_data.IndexOf(" HTTP")
                If tpo >= 0 Then query_data = query_data.Substring(0, tpo)
                ' For POST, query_data is the body: it goes into the host's post buffer minus a
                ' trailing CRLF, encoded with the system default code page, and the URL query
                ' becomes the request's query; for other actions query_data is the query itself.
                If action = "POST" Then
                    If query_data IsNot Nothing Then
                        If query_data.EndsWith(vbCrLf, StringComparison.Ordinal) Then
                            query_data = Mid(query_data, 1, Len(query_data) - 2)
                        End If
                        host1.AddPostBuffer(System.Text.Encoding.Default.GetBytes(query_data))
                    End If
                    host1.ProcessRequestToString(lnk_mod, post_data)
                Else
                    host1.ProcessRequestToString(lnk_mod, query_data)
                End If
            End SyncLock
        Catch ex As Exception
            ' On any failure a minimal HTML error page is sent with a header, so the client still
            ' gets a response.
            msg = "Processing ASP.NET page: " & ex.Message
            WriteMon("Error", msg)
            tcpsend_header(state, "text/html")
            tcp_start_send(state, "<html><body>Error " & msg & "</body></html>", True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True and caches the host only when it starts without reporting an error; on failure
    ''' ASPNetStarted is cleared, which handle_aspnet checks to drop the request, and the cached
    ''' host is left as it was.
    ''' </summary>
    Function CreateASPNETHost() As Boolean
        Dim msg As String = ""
        Dim lnk_mod As String = "/"
        Dim physical_path As String = ""
        Dim start As Integer

        ' A previously cached host is stopped first; errors while stopping are ignored so a new
        ' host can still be built.
        If ASPHostsCache IsNot Nothing Then
            Try
                ASPHostsCache.Stop()
            Catch ex As Exception
            End Try
        End If
        Try
            ' The physical root is the html folder under gExePath, with forward slashes turned
            ' into backslashes.
            physical_path = gExePath & "/html/"
            physical_path = Replace(physical_path, "/", "\")
            physical_path = FixPath(physical_path)
            ' DoEvents lets pending window messages run between the setup steps.
            Application.DoEvents()
            host1 = New ASPHost.ASPRuntimeHost()
            Application.DoEvents()
            Application.DoEvents()
            host1.cVirtualPath = lnk_mod
            Application.DoEvents()
            host1.cPhysicalDirectory = physical_path
            Application.DoEvents()
            ' The application base is the physical path cut just before the separator preceding
            ' "html": for "C:\App\html\", "html" starts at 8 and Mid takes 6 characters, giving
            ' "C:\App"; InStr finds the first "html" anywhere in the path.
            start = InStr(physical_path, "html")
            host1.cApplicationBase = Mid(physical_path, 1, start - 2)
            host1.ParameterData = hsiface
            Application.DoEvents()

            Dim sprivatepath As String = ""


            ' this enables us to hot-plug plug-ins (assemblies do not need to be in main bin dir, but a sub-dir only) also, stops HS from locking the dll file.
            sprivatepath = gExePath + "/Scheduler.dll;" + gExePath + "/bin/homeseer/ZenmeTo.dll;" + gExePath + "/HSCF.dll;" + gExePath + "/HomeSeerAPI.dll;" + gExePath + "/bin/homeseer/pluginsdk_1_5_0_0/PluginSdk.dll;" + gExePath + "/SyvoNia.dll"

            sprivatepath = FixPath(sprivatepath)
            Application.DoEvents()
            ' The list is semicolon-separated full paths, normalised by FixPath like the physical
            ' path.
            host1.ShadowCopyAssemblies = sprivatepath

            Application.DoEvents() ' give windows a chance to do something
            host1.Start()
            Application.DoEvents()

            Application.DoEvents()

            ' Start reports failure through bError and cErrorMsg rather than an exception, so both
            ' this check and the Catch are needed.
            If (host1.bError = True) Then
                WriteMon("Error", "Creating ASP Host (1): " & host1.cErrorMsg)
                ASPNetStarted = False
                CreateASPNETHost = False
                Exit Function
            End If
            Application.DoEvents()

            ' The cache and flag are set only after a successful start, so a host whose start
            ' reported an error is not cached.
            ASPHostsCache = host1
            ASPNetStarted = True

            CreateASPNETHost = True
        Catch ex As Exception
            msg = "Creating ASP Host (2): " & ex.Message
            WriteMon("Error", msg)
            ASPNetStarted = False
            CreateASPNETHost = False
        End Try
    End Function

    Sub UpdateASPHostAssemblies()
    End Sub

End Class
End Namespace
