Imports Scheduler
Imports System.Text
Imports Scheduler.PageBuilderAndMenu
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.IO.Compression
Imports HS.Utils

Namespace SyvoNia

Partial Class Web_Server

#Region "Helpers"

    Private Sub ServerPost_CheckRegLinks(ByRef page As String, ByRef page_handled As Boolean, ByRef data As String,
                                         ByRef state As StateObject)
        Dim rLink As Integer
        Dim rPagedev As RegLinks
        Dim sPage As String
        Dim sRet As String, red_page As String
        sPage = ""
        sRet = ""
        red_page = ""
        On Error Resume Next
        Err.Clear()
        For rLink = 0 To gRegLinks.Count - 1
            If gRegLinks(rLink) Is Nothing Then Continue For
            rPagedev = gRegLinks(rLink)
            Err.Clear()
            sPage = rPagedev.wpdObj.link
            If Err.Number = 0 Then
                If page = sPage Then
                    page_handled = True
                    If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then _
                        fDEBUG_SERVER("tcp_post->Calling plug-in PagePut with data: " & sPage)
                    sRet = ""
                    If Not Scheduler.Global_Utils.CheckUserAccess(USER_GUEST) Then sRet = gHSPI.PagePut(rPagedev.wpdObj.plugInName, data)
                    If sRet Is Nothing Then sRet = ""
                    If sRet.ToUpper.Contains("HTTP/1.0") Or sRet.ToUpper.Contains("HTTP/1.1") Then 'check if raw return
                        If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then _
                            fDEBUG_SERVER("tcp_post->Returning RAW plug-in PagePut: " & sPage)
                        tcp_start_send(state, sRet, True)
                        Exit For
                    ElseIf Len(sRet) > 0 Then
                        If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then _
                            fDEBUG_SERVER("tcp_post->Returning plug-in PagePut data: " & sPage)
                        Dim stpage As New clsPageBuilder("temp")
                        stpage.reset()
                        stpage.AddBody(stpage.AddTitleBar(rPagedev.wpdObj.page_title, "", False) & sRet)
                        tcpsend_data(state, stpage.BuildPage(), "text/html")
                        Exit For
                    Else
                        red_page = gHSPI.GenPage(rPagedev.wpdObj.plugInName, gLastPage)
                        If red_page Is Nothing Then red_page = ""
                        If red_page.ToUpper.Contains("HTTP/1.0") Or red_page.ToUpper.Contains("HTTP/1.1") Then  'check if raw return
                            If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then _
                                fDEBUG_SERVER(
                                    "tcp_post->Empty PagePut Return, Returning plug-in GenPage data RAW: " & sPage)
                            tcpsend_data(state, red_page, "text/html")
                        Else
                            If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then _
                                fDEBUG_SERVER(
                                    "tcp_post->Empty PagePut Return, Returning plug-in GenPage data COOKED: " & sPage)
                            Dim stpage As New clsPageBuilder("temp")
                            stpage.reset()
                            stpage.AddBody(stpage.AddTitleBar(rPagedev.wpdObj.page_title, "", False) & red_page)
                            tcpsend_data(state, stpage.BuildPage(), "text/html")
                        End If
                        Exit For
                    End If
                End If
            End If
        Next rLink
    End Sub

    Private Sub ServerPost_BigCaseStatement(ByRef page As String, ByRef state As StateObject,
                                            ByRef page_handled As Boolean)
        confPage.reset()
        confPage.AddMenuBar()
        Select Case True
            Case Server_Link_Exception(page) = True
                page_handled = True
                Select Case Mid$(page, 1, 4)
                    Case Is = "blan"
                        tcpsend_data(state, "&nbsp;", "text/html")
                    Case Is = "repl"
                        Dim rd As String = HandleReplaceDevicePost(state)
                        tcpsend_data(state, Replace_Device(confPage, state, rd), "text/html")
                    Case Else
                        page_handled = False
                End Select
            Case Else
                ' no match... do nothing
        End Select
    End Sub

    Private Function Server_Link_Exception(ByVal Link_Page As String) As Boolean
        Dim l_page As String

        Server_Link_Exception = False
        If Link_Page Is Nothing Then Link_Page = ""
        If Link_Page.Trim = "" Then Exit Function
        If Link_Page.Trim.Length < 4 Then Exit Function

        l_page = Link_Page.Trim
        If l_page.StartsWith("/") Then l_page = Mid$(l_page, 2)
        If l_page.StartsWith("\") Then l_page = Mid$(l_page, 2)
        If l_page.StartsWith(".") Then l_page = Mid$(l_page, 2)

        If l_page.Length < 4 Then Exit Function
        If l_page.Length = 4 Then Return True

        Select Case True
            Case l_page.Trim.ToLower = "code" : Return True
            Case l_page.ToLower.StartsWith("conf_") : Return True
            Case l_page.ToLower.StartsWith("even0") : Return True
            Case l_page.ToLower.StartsWith("deun") : Return True
            Case l_page.ToLower.StartsWith("dvop") : Return True
            Case l_page.ToLower.StartsWith("dvgp") : Return True
            Case l_page.ToLower.StartsWith("devc") : Return True
            Case l_page.ToLower.StartsWith("evop") : Return True
            Case l_page.ToLower.StartsWith("evcd") : Return True
            Case l_page.ToLower.StartsWith("evdr") : Return True
            Case l_page.ToLower.StartsWith("mnzw") : Return True
            Case l_page.ToLower.StartsWith("mnza") : Return True
            Case l_page.ToLower.StartsWith("mnzs") : Return True
            Case l_page.ToLower.Trim = "plug" : Return True
            Case l_page.ToLower.StartsWith("repl") : Return True
            Case l_page.ToLower.StartsWith("swlo") : Return True
            Case l_page.ToLower.Trim = "tool" : Return True
            Case l_page.ToLower.StartsWith("zwcf") : Return True
            Case l_page.ToLower.StartsWith("zwsn") : Return True
            Case l_page.ToLower.Trim = "zwho" : Return True
            Case Else
                Dim c As String = Mid$(l_page, 5, 1).ToLower
                Select Case c
                    Case Is = "&", "?" : Return True
                    Case Else
                        Dim bIsC1Num As Boolean = False
                        If Asc(c) >= Asc("0"c) And Asc(c) <= Asc("9"c) Then bIsC1Num = True
                        Select Case True
                            Case (l_page.ToLower.StartsWith("deva") And bIsC1Num) : Return True
                            Case (l_page.ToLower.StartsWith("evoc") And bIsC1Num) : Return True
                            Case (l_page.ToLower.StartsWith("mail") And bIsC1Num) : Return True
                            Case (l_page.ToLower.StartsWith("mrep") And bIsC1Num) : Return True
                            Case (l_page.ToLower.StartsWith("mess") And bIsC1Num) : Return True
                            Case Else
                                Return False
                        End Select
                End Select
        End Select

        Return False
    End Function

    Private Function GetEvDvNumber(ByRef state As StateObject) As Integer
        If state Is Nothing Then Return -1
        Dim i As Integer
        For i = 0 To state.lPairs - 1
            Select Case state.tPair(i).Name.ToLower
                Case Is = "hseventnumber"
                    Return CInt(Val(state.tPair(i).Value.Trim))
                Case Is = "hsdevicenumber"
                    Return CInt(Val(state.tPair(i).Value.Trim))
            End Select
        Next
        Return -1
    End Function

#Region "Send Data"

    Private Sub TCPSendDefaultHeader(ByRef state As StateObject, ByVal sRequest As String)
        Dim hdr As New StringBuilder
        On Error Resume Next
        hdr.Append("HTTP/1.0 200 OK" & vbCrLf)
        hdr.Append("Server: HomeHub" & vbCrLf)
        hdr.Append("Cache-Control: no-cache" & vbCrLf)
        hdr.Append(GetContentType(sRequest))
        hdr.Append("Accept-Ranges: none" & vbCrLf)
        hdr.Append("Content-Length: 0" & vbCrLf & vbCrLf)

        tcp_start_send(state, hdr.ToString, True)
    End Sub

    Private Function GetContentType(ByVal sRequest As String) As String
        Dim hdr As New StringBuilder
        If sRequest.EndsWith("GIF") Then
            hdr.Append("Content-Type: image/gif" & vbCrLf)
            hdr.Append("contentFeatures.dlna.org: DLNA.ORG_PN=GIF_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                       vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("JPG") Or sRequest.EndsWith("JPEG") Then
            hdr.Append("Content-Type: image/jpeg" & vbCrLf)
            hdr.Append("contentFeatures.dlna.org: DLNA.ORG_PN=JPEG_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                       vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("PNG") Then
            hdr.Append("Content-Type: image/png" & vbCrLf)
            hdr.Append("contentFeatures.dlna.org: DLNA.ORG_PN=PNG_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                       vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("SVG") Then
            hdr.Append("Content-Type: image/svg+xml" & vbCrLf)
            hdr.Append("contentFeatures.dlna.org: DLNA.ORG_PN=PNG_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                       vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("HTM") Or sRequest.EndsWith("HTML") Then
            hdr.Append("Content-Type: text/html" & vbCrLf)
        ElseIf sRequest.EndsWith("WML") Then
            hdr.Append("Content-Type: text/vnd.wap.wml" & vbCrLf)
        ElseIf sRequest.EndsWith("WBMP") Then
            hdr.Append("Content-Type: image/vnd.wap.wbmp" & vbCrLf)
        ElseIf sRequest.EndsWith("WMLC") Or sRequest.EndsWith("WSC") Then
            hdr.Append("Content-Type: application/vnd.wap.wmlc" & vbCrLf)
        ElseIf sRequest.EndsWith("WMLS") Or sRequest.EndsWith("WMLSCRIPT") Or sRequest.EndsWith("WS") Then
            hdr.Append("Content-Type: text/vnd.wap.wmlscript" & vbCrLf)
        ElseIf sRequest.EndsWith("WAV") Then
            hdr.Append("Content-Type: audio/x-wav" & vbCrLf)
            hdr.Append(
                "contentFeatures.dlna.org: DLNA.ORG_OP=00;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("SWF") Then
            hdr.Append("Content-Type: application/x-shockwave-flash" & vbCrLf)
        ElseIf sRequest.EndsWith("SPF") Then
            hdr.Append("Content-Type: application/futuresplash" & vbCrLf)
        ElseIf sRequest.EndsWith("CSS") Then
            hdr.Append("Content-Type: text/css" & vbCrLf)
        ElseIf sRequest.EndsWith("MP3") Then
            hdr.Append("Content-Type: audio/mpeg" & vbCrLf)
            hdr.Append(
                "contentFeatures.dlna.org: DLNA.ORG_PN=MP3;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("MPG") Then
            hdr.Append("Content-Type: video/mpeg" & vbCrLf)
            hdr.Append(
                "contentFeatures.dlna.org: DLNA.ORG_PN=MPEG1;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("AVI") Then
            hdr.Append("Content-Type: video/avi" & vbCrLf)
            hdr.Append(
                "contentFeatures.dlna.org: DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("MP4") Then
            hdr.Append("Content-Type: video/mp4" & vbCrLf)
            hdr.Append(
                "contentFeatures.dlna.org: DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("WMV") Then
            hdr.Append("Content-Type: video/x-ms-wmv" & vbCrLf)
            hdr.Append("contentFeatures.dlna.org: DLNA.ORG_PN=WMVMED_BASE;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                       vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("WMA") Then
            hdr.Append("Content-Type: audio/x-ms-wma" & vbCrLf)
            hdr.Append("contentFeatures.dlna.org: DLNA.ORG_PN=WMABASE;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                       vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("OGG") Then
            hdr.Append("Content-Type: audio/ogg" & vbCrLf)
            hdr.Append(
                "contentFeatures.dlna.org: DLNA.ORG_OP=00;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" &
                vbCrLf)
            hdr.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("JS") Then
            hdr.Append("Content-Type: application/javascript" & vbCrLf)
        ElseIf sRequest.EndsWith("ICO") Then
            hdr.Append("Content-Type: image/x-ico" & vbCrLf)
        ElseIf sRequest.EndsWith("ZIP") Then
            hdr.Append("Content-Type: application/zip" & vbCrLf)
        Else
            hdr.Append("Content-Type: application/octet-stream" & vbCrLf)
        End If

        Return hdr.ToString
    End Function

    Private Sub TCPSendRedirect(ByRef state As StateObject, ByRef redirect As String)
        Dim sResp As String = ""
        Dim hdr As New StringBuilder
        On Error Resume Next
        sResp = "<html><head>"
        sResp &= "<META HTTP-EQUIV=REFRESH CONTENT=""0;URL=" & redirect & """>"
        sResp &= "</head><body></body></html>"

        hdr.Append("HTTP/1.0 200 OK" & vbCrLf)
        hdr.Append("Server: HomeHub" & vbCrLf)
        hdr.Append("Cache-Control: no-cache" & vbCrLf)
        hdr.Append("Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf)
        hdr.Append("Content-Length: " & WebEncoding.GetBytes(sResp).Length.ToString & vbCrLf & vbCrLf)
        hdr.Append(sResp)
        tcp_start_send(state, hdr.ToString, True)
    End Sub

    Private Sub TCPSendRedirectAndClearRemoteLicenseCookie(ByRef state As StateObject, ByRef redirect As String)
        Dim sResp As String = "<html><head>" &
                              "<META HTTP-EQUIV=REFRESH CONTENT=""0;URL=" & redirect & """>" &
                              "</head><body></body></html>"
        Dim sHead As New System.Text.StringBuilder
        Dim byBody As Byte() = WebEncoding.GetBytes(sResp)
        Dim sHostHeader As String = GetHeaderByName(state, "Host")
        Dim sHost As String = ""
        Dim sDomain As String = ""
        If Not String.IsNullOrEmpty(sHostHeader) Then
            sHost = sHostHeader.Trim
            Dim iPort As Integer = sHost.IndexOf(":"c)
            If iPort > 0 Then sHost = sHost.Substring(0, iPort)
            Dim iDomainStart As Integer = sHost.IndexOf("."c)
            If iDomainStart > 0 AndAlso iDomainStart < sHost.Length - 1 Then sDomain = "." & sHost.Substring(iDomainStart + 1)
        End If

        sHead.Append("HTTP/1.0 302 Found" & vbCrLf)
        sHead.Append("Server: HomeHub" & vbCrLf)
        sHead.Append("Cache-Control: no-cache" & vbCrLf)
        sHead.Append("Pragma: no-cache" & vbCrLf)
        sHead.Append("Location: " & redirect & vbCrLf)
        sHead.Append("Set-Cookie: License=; expires=Thu, 01 Jan 1970 00:00:00 GMT; Max-Age=0; path=/; domain=.hubcloud.example" & vbCrLf)
        sHead.Append("Set-Cookie: User=; expires=Thu, 01 Jan 1970 00:00:00 GMT; Max-Age=0; path=/; domain=.hubcloud.example" & vbCrLf)
        sHead.Append("Clear-Site-Data: " & Chr(34) & "cookies" & Chr(34) & vbCrLf)
        sHead.Append("Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf)
        sHead.Append("Content-Length: " & byBody.Length.ToString & vbCrLf & vbCrLf)
        sHead.Append(sResp)
        tcp_start_send(state, sHead.ToString, True)
    End Sub

#End Region


#End Region

#Region "Data title tags"

#End Region

    Friend Sub tcpsend_data(ByRef state As StateObject, ByRef data As String, ByVal content_type As String)
        Dim sb As New StringBuilder
        Dim return_code As String = "200 OK"
        If state.returnErrorCode <> "" Then
            return_code = state.returnErrorCode
        End If

        sb.Append("HTTP/1.0 " + return_code + vbCrLf)
        sb.Append("Server: HomeHub" + vbCrLf)
        sb.Append("Cache-Control: no-cache" + vbCrLf)
        sb.Append("Access-Control-Allow-Origin: *" + vbCrLf)
        sb.Append("Content-Type: " + content_type + "; charset=" + WebEncoding.WebName + vbCrLf)
        sb.Append("Accept-Ranges: none" + vbCrLf)

        ' need to convert to a byte array for this
        Dim byStr As Byte() = WebEncoding.GetBytes(data)

        sb.Append("Content-Length: " + byStr.Length.ToString + vbCrLf + vbCrLf)

        state.disconnect += 1
        Send(state, sb.ToString)
        Send(state, byStr, byStr.Length)

    End Sub

    Friend Sub tcpsend_header(ByRef state As StateObject, ByRef mime_type As String)
        Dim sb As New StringBuilder
        Dim return_code As String = "200 OK"
        If state.returnErrorCode <> "" Then
            return_code = state.returnErrorCode
        End If

        sb.Append("HTTP/1.0 " + return_code + vbCrLf)
        sb.Append("Server: HomeHub" + vbCrLf)
        sb.Append("Cache-Control: no-cache" + vbCrLf)
        sb.Append("Access-Control-Allow-Origin: *" + vbCrLf)
        sb.Append("Content-Type: " + mime_type + "; charset=" + WebEncoding.WebName + vbCrLf)
        sb.Append("Accept-Ranges: none" + vbCrLf + vbCrLf)

        tcp_start_send(state, sb.ToString, False)
    End Sub

    Public Sub tcp_start_send_script(ByRef state As StateObject, ByRef st As String, ByRef disconnect As Boolean)

        Dim sb As New StringBuilder
        Dim content_type As String = ""

        If state.content_type <> "" Then
            Dim return_code As String = "200 OK"
            If state.returnErrorCode <> "" Then
                return_code = state.returnErrorCode
            End If
            content_type = state.content_type
            sb.Append("HTTP/1.0 " + return_code + vbCrLf)
            sb.Append("Server: HomeHub" + vbCrLf)
            sb.Append("Cache-Control: no-cache" + vbCrLf)
            sb.Append("Content-Type: " + content_type + "; charset=" + WebEncoding.WebName + vbCrLf + vbCrLf)
            tcp_start_send(state, sb.ToString, False)
            state.content_type = ""
        End If

        tcp_start_send(state, st, disconnect)
    End Sub

    Public Sub tcp_start_send_binarywrite(ByRef state As StateObject, ByRef st() As Byte, ByRef disconnect As Boolean)

        Dim sb As New StringBuilder
        Dim content_type As String = ""

        If state.content_type <> "" Then
            Dim return_code As String = "200 OK"
            If state.returnErrorCode <> "" Then
                return_code = state.returnErrorCode
            End If
            content_type = state.content_type
            sb.Append("HTTP/1.0 " + return_code + vbCrLf)
            sb.Append("Server: HomeHub" + vbCrLf)
            sb.Append("Cache-Control: no-cache" + vbCrLf)
            sb.Append("Content-Type: " + content_type + "; charset=" + System.Text.Encoding.Default.WebName + vbCrLf + vbCrLf)
            tcp_start_send(state, sb.ToString, False)
            state.content_type = ""
        End If

        tcp_start_send(state, st, disconnect)
    End Sub

    Public Sub tcp_start_send(ByRef state As StateObject, ByRef st As String, ByRef disconnect As Boolean)
        If state Is Nothing Then Exit Sub
        If st = "" Then Exit Sub
        If gHTTPServerRunning = False Then Exit Sub
        If disconnect = False Then state.disconnect += 1
        Send(state, st)
    End Sub

    Public Sub tcp_start_send(ByRef state As StateObject, ByRef st As Byte(), ByRef disconnect As Boolean)
        On Error Resume Next
        If state Is Nothing Then Exit Sub
        If st Is Nothing Then Exit Sub
        If gHTTPServerRunning = False Then Exit Sub
        If disconnect = False Then state.disconnect += 1
        Send(state, st, st.Length)
    End Sub

End Class

End Namespace
