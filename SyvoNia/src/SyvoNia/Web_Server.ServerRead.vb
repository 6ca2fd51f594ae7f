Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Web.HttpUtility
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports Scheduler
Imports ObbeRio.Model
Imports Newtonsoft.Json
Imports ZenmeTo.DashboardManager

Namespace SyvoNia
Partial Friend Class Web_Server

    Public Sub ServerRead(ByVal sdata As String, ByVal state As Scheduler.StateObject)
        Dim tmp_pos As Integer

        Dim header As String = ""
        Dim bodydata As String = ""
        Dim Hdr As String = ""
        Dim sdata2 As String = ""
        Dim d As String()
        Dim Authorized, secondaryAuth As Boolean
        Dim ep, eplocal As System.Net.IPEndPoint
        Dim IPAddress, IPLocalAddress As System.Net.IPAddress
        Dim Add As IPAddressTrack = Nothing
        Dim extension As String
        Dim i As String()
        Dim j As Integer
        Dim CommaPos As Integer = 0
        Dim pdata As Byte() = Nothing
        Dim IPLocal As Boolean
        Dim handled As Boolean
        On Error Resume Next
        If String.IsNullOrEmpty(sdata) Then sdata = ""

        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_TRACE("Enter ServerRead (Index: " + state.index.ToString + ", Len=" & sdata.Length.ToString & ")")

        If state.index = state.PreIndex Then
            state.TotalBytes += sdata.Length
        Else
            state.PreIndex = state.index
            state.TotalBytes = sdata.Length
        End If

        If state.MYHSClientID = 0 Then
            ep = state.workSocket.RemoteEndPoint
            IPAddress = ep.Address
            Dim addr As AddressFamily = ep.AddressFamily

            eplocal = state.workSocket.LocalEndPoint
            IPLocalAddress = eplocal.Address

        End If

        If (state.MYHSClientID = 0) Then
            state.remoteip = IPAddress.ToString
            gLastLoggedInRemoteIP = IPAddress.ToString
        Else
            gLastLoggedInRemoteIP = gHostIP
        End If

        If (state.MYHSClientID = 0) Then
            If IPBlock_Enabled Then
                Add = Nothing
                If gHostIP <> IPAddress.ToString Then
                    Add = Add_Check_IP(IPAddress)
                    If Not (Add Is Nothing) Then
                        If Add.Status = IPAddressTrack.IPAT_Status.Block Then
                            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Read: Blocking IP " & IPAddress.ToString)
                            state.workSocket.Close()
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        Authorized = False
        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then
            fDEBUG_SERVER("  ")
            fDEBUG_SERVER("=========================================================")
            fDEBUG_SERVER("Read Start: Data Arrival #" & state.index.ToString)
            fDEBUG_SERVER("Read Start: From IP=" & IPAddress.ToString)
            fDEBUG_SERVER("Read Start: Data Length=" & sdata.Length.ToString)
            fDEBUG_SERVER("Read Start: Data (Up to 50)=" & IIf(sdata.Length > 50, Left(sdata, 50), sdata))
            fDEBUG_SERVER("=========================================================")
        End If


        Dim offset As Integer = 0
        Dim ishttp As Boolean

        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Read: Getting headers.")

        Call ServerRead_GetHeaders(state, ishttp, bodydata, sdata, offset, pdata)

        If state.hdrs.Count <= 1 Then
            'we need the get to know if the first line is a full header before we can process it
            'if hdrs.count is < 1 then there is no header detected yet, so exit until we know we have gotten all the header before continuing
            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then
                fDEBUG_TRACE("Exit  ServerRead(1)")
                fDEBUG_SERVER("------------------")
                fDEBUG_SERVER("  Read: EXIT (1)")
                fDEBUG_SERVER("------------------")
            End If
            Exit Sub
        Else
            Hdr = state.hdrs(1).ToString
            If Hdr.ToUpper.StartsWith("GET") Or Hdr.ToUpper.StartsWith("HEAD") Then
                If Not ishttp Then
                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then
                        fDEBUG_TRACE("Exit  ServerRead(2)")
                        fDEBUG_SERVER("------------------")
                        fDEBUG_SERVER("  Read: EXIT (2)")
                        fDEBUG_SERVER("------------------")
                    End If
                    Exit Sub
                End If
            ElseIf Hdr.ToUpper.StartsWith("OPTIONS") Then
                If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then
                    fDEBUG_TRACE("Exit  ServerRead(3)")
                    fDEBUG_SERVER("------------------")
                    fDEBUG_SERVER("  Read: EXIT (3)")
                    fDEBUG_SERVER("------------------")
                End If
                Exit Sub
            ElseIf Hdr.ToUpper.StartsWith("POST") Then
                If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Found POST")
                'grab the data past the slash on the 'post' line then, if there is data past the space at the end of the filename, strip it off
                'this is where the form information is sometimes placed
                tmp_pos = InStr(1, Hdr, "/")
                If tmp_pos <> 0 Then
                    header = Mid(Hdr, tmp_pos)
                    tmp_pos = InStr(1, header, " ")
                    If tmp_pos <> 0 Then
                        header = Mid(header, 1, tmp_pos - 1)
                        gLastPage = header
                    End If
                End If 'if get data by post was included in action page filename
                If bodydata = "" Then
                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then
                        fDEBUG_SERVER("Read: (POST) Exiting due to no more data.")
                        fDEBUG_TRACE("Exit  ServerRead(4)")
                        fDEBUG_SERVER("------------------")
                        fDEBUG_SERVER("  Read: EXIT (4)")
                        fDEBUG_SERVER("------------------")
                    End If
                    Exit Sub
                End If
            End If
        End If

        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Checking if local IP address")

        If state.MYHSClientID = 0 Then
            IPLocal = ServerRead_is_local_add(IPAddress, IPLocalAddress)
        Else
            IPLocal = True
        End If
        header = state.hdrs(1).ToString.ToUpper

        Dim reqParts As String() = header.Split(" "c)
        Dim reqPath As String = ""
        If reqParts.Length >= 3 AndAlso reqParts(2).StartsWith("HTTP") Then
            reqPath = reqParts(1)
        End If
        Dim mediaPath As String = reqPath
        If mediaPath.Contains("?") Then mediaPath = ""

        ' Check if authorized by MEDIA or related file (CSS and script)
        If reqParts(0) = "GET" And reqPath = "/" And gStartWithCustom And gCustomPageFile1.Trim <> "" And Not gCustomPassword Then
            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Authorized by Custom Start Page No Password")
            Authorized = True
        ElseIf mediaPath <> "" Then
            If mediaPath.EndsWith(".JPG") Or
               mediaPath.EndsWith(".WAV") Or
               mediaPath.EndsWith(".JPEG") Or
               mediaPath.EndsWith(".MOV") Or
               mediaPath.EndsWith(".WMA") Or
               mediaPath.EndsWith(".GIF") Or
               mediaPath.EndsWith(".CSS") Or
               mediaPath.EndsWith(".MP3") Or
               mediaPath.EndsWith(".MPG") Or
               mediaPath.EndsWith(".MPEG") Or
               mediaPath.EndsWith(".PNG") Or
               mediaPath.EndsWith(".SVG") Or
               mediaPath.EndsWith(".WMV") Or
               mediaPath.EndsWith(".ICO") Or
               mediaPath.EndsWith(".AVI") Then
                Call fDEBUG_SERVER("Authorized by MEDIA")
                Authorized = True
            End If
        End If

        If gNeedToLogIn And Not Authorized Then
            'need to eat cookie
            gNeedToLogIn = False
            Dim mystring As String
            mystring = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=""HomeSeer" & gLcnt.ToString & """" & vbCrLf & vbCrLf
            Send(state, mystring)
            gLastLoggedInUser = ""
            SetCurrentUserObj(gLastLoggedInUser)
        Else 'handled during login page load not here
            If Not Authorized Then ' user not signed in yet
                ServerRead_GetCookies(state)
                ServerRead_GetAuthorization(state, Authorized, IPLocal, IPAddress)


                If state.MYHSClientID <> 0 Then
                    Dim user_cookie As HomeSeerAPI.Pair
                    Dim user As String
                    For Each user_cookie In gCookiePairs
                        If user_cookie.Name.ToLower = "user" Then
                            Dim enc As New AES("YOUR_COOKIE_KEY")
                            user = enc.DecryptFromBase64(user_cookie.Value)
                            If user <> "" Then
                                gLastLoggedInUser = user
                                SetCurrentUserObj(gLastLoggedInUser)
                                LoginUser(user.ToLower, gLcnt)
                                state.UserName = gCurrentUserObj.username
                                state.UserRights = gCurrentUserObj.Rights
                                Authorized = True
                                IPLocal = False
                                If Not CheckUserOnlyExists(user) Then
                                    If Not UserMissingMessageDisplayed Then
                                        UserMissingMessageDisplayed = True
                                        WriteMon(ELogType.Warning, "HomeSeer", "A remote user from MyHS has connected but the user " & user & " has not been added to your system so the rights are being set to guest. Please add this user in setup to give them the proper access.")
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

            End If

            Dim hx As String() = header.Split(" ")
            Dim file As String = ""
            If hx IsNot Nothing AndAlso hx.Length >= 2 Then
                file = hx(1)
            End If

            If Not Authorized And file <> "/LOGIN" Then
                If (state.MYHSClientID = 0) Then
                    ServerRead_SetLocalUser(state, Authorized, IPLocal, IPAddress.ToString)
                Else
                    ServerRead_SetLocalUser(state, Authorized, IPLocal, gHostIP)
                End If
            End If

            If state.MYHSClientID = 0 Then
                If IPBlock_Enabled Then
                    If Not Authorized Then ' not authorized thru LAN
                        If Not (Add Is Nothing) Then Add.Hit()
                    End If
                End If
            End If

            If Hdr.ToUpper.StartsWith("POST") Then  ' Got data from a post

                If bodydata <> "" Then

                    ' Find the length, seperate the data
                    Dim boundary_found As Boolean = False
                    If Not String.IsNullOrEmpty(state.boundary) Then
                        boundary_found = True
                    End If

                    state.post_data.Append(bodydata)

                    Dim savetimer = New Stopwatch()
                    savetimer.Start()
                    state.post_array_length += pdata.Length
                    state.post_array = MergeByteBuffers(state.post_array, pdata, pdata.Length)
                    savetimer.Stop()

                    If state.post_array.Length > 10000000 Then
                        savetimer.Reset()
                        savetimer.Start()
                        AppendAllBytes(FixPath(gExePath + "\Temp\post" + state.file_index.ToString), state.post_array)
                        savetimer.Stop()
                        Console.WriteLine("Post, save 10MB: " + savetimer.ElapsedMilliseconds.ToString)
                        state.post_array = Nothing
                        ReDim state.post_array(-1)
                        state.post_data.Clear()
                    End If

                    Dim HeadLen As Integer = offset
                    If boundary_found Then
                        'calculate the boundary length and subtract it from offset in order to disregard that data
                        If Not state.post_data Is Nothing Then
                            i = state.post_data.ToString.Split(New String() {state.boundary}, StringSplitOptions.None)
                            If i Is Nothing Then
                                offset = state.boundary.Length
                            Else
                                offset = state.boundary.Length * i.Length
                            End If
                        End If
                    End If
                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("tcpserver_Read->POST " & Hdr & ", HeadLen (Old)=" & HeadLen.ToString & ", (New)=" & offset.ToString)

                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("tcpserver_Read->POST " & Hdr & ", Just Received: " & bodydata.Length.ToString & ", Current Total: " & state.post_data.Length.ToString & ", Expected Total: " & state.post_len.ToString & ", New Method=" & state.TotalBytes.ToString)


                    ' if the current total length is => the purported length of the post data, then we have all the data and can handle it
                    If state.post_array_length >= state.post_len Or (boundary_found And state.TotalBytes >= state.post_len) Then
                        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Read: (POST) POST_END")

                        d = Hdr.Split(" ")
                        Dim page As String = d(1) ' just for a break point

                        Dim postedbyjson As Boolean = False
                        If Authorized Then
                            postedbyjson = True
                        Else
                            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Not Authorized - getting login(1)")
                            header = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=""HomeSeer" & gLcnt.ToString & """" & vbCrLf & vbCrLf
                            state.DevBookmark = 0
                            Send(state, header)
                        End If


                        If postedbyjson Then
                            ServerPost(state, state.post_data.ToString, Hdr, Authorized)
                        Else
                            Call tcp_start_send(state, PageError(RM.GS("UnAuthorized"), "#FF0000", RM.GS("Secondary_authorization")), True)
                        End If

                        state.post_data.Length = 0
                        state.post_len = 999999
                        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Read: (POST) POST_ACTION_DONE")

                    End If

                Else
                    ' no data comming in on post so ignore it
                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("tcpserver_Read->POST " & Hdr)
                End If

            Else 'completed pieces I am not dealing with to prevent resources being served

                If gWebPostOnly Then ' Only allowing posts
                    state.workSocket.Shutdown(SocketShutdown.Both)
                    state.workSocket.Close()
                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("POST only exit")
                Else 'all pieces ****GET****
                    If Not Authorized Then
                        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Not Authorized - getting login(2)")
                        header = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=""HomeSeer" & gLcnt.ToString & """" & vbCrLf & vbCrLf
                        state.DevBookmark = 0
                        Send(state, header)
                        Exit Sub
                    End If

                    Hdr = state.hdrs(1).ToString
                    If Hdr.ToUpper.StartsWith("HEAD") Then
                        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("tcpserver_Read->HEAD " & Hdr)
                        tmp_pos = InStr(1, Hdr, " ")
                        CommaPos = InStr(tmp_pos + 1, Hdr, " ")
                        sdata2 = Mid(Hdr, tmp_pos, CommaPos - tmp_pos).Trim
                        TCPSendFile(state, sdata2, True, False)
                    ElseIf Hdr.Contains("GET") Then

                        Dim FormData As String = ""
                        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("tcpserver_Read->GET " & Hdr)

                        tmp_pos = InStr(1, Hdr, "?")

                        state.lPairs = 0
                        If tmp_pos <> 0 Then
                            ' Get form data directly passed by the get string
                            FormData = Mid(Hdr, tmp_pos + 1)
                            CommaPos = InStr(tmp_pos, Hdr, " ")
                            GetFormData(Mid(Hdr, tmp_pos + 1, CommaPos - tmp_pos - 1), state)
                        End If

                        tmp_pos = InStr(1, Hdr, " ")
                        CommaPos = InStr(tmp_pos + 1, Hdr, " ")
                        sdata2 = Mid(Hdr, tmp_pos, CommaPos - tmp_pos).Trim


                        j = sdata2.IndexOf("?")
                        If j >= 0 Then
                            extension = sdata2.Substring(0, j)
                            If extension.Contains(".") Then
                                extension = extension.Substring(extension.IndexOf("."))
                                extension = extension.ToUpper
                            Else
                                extension = ""
                            End If

                        Else
                            If sdata2.Contains(".") Then
                                extension = sdata2.Substring(sdata2.IndexOf("."))
                                extension = extension.ToUpper
                            Else
                                extension = ""
                            End If
                        End If

                        If extension = ".JS" Or extension = ".CSS" Or extension = ".PNG" Or extension = ".GIF" Or extension = ".ICO" Or extension = ".JPG" Or extension = ".SVG" Then
                            TCPSendFile(state, sdata2, False, False)
                            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Sending js document exit.")
                        Else

                            If gDisplayRegistrationPage Then
                                gDisplayRegistrationPage = False
                                state.redirect = "/register.html?page=userinfo"
                                Call TCPSendRedirect(state, state.redirect)
                                Exit Sub
                            End If
                            If Not (sdata2.Trim.ToUpper.EndsWith(".JPG") OrElse sdata2.Trim.ToUpper.EndsWith(".CSS") OrElse
                                    sdata2.Trim.ToUpper.EndsWith(".GIF") OrElse sdata2.Trim.ToUpper.EndsWith(".JPEG") OrElse
                                    sdata2.Trim.ToUpper.EndsWith(".JS") OrElse sdata2.Trim.ToUpper.EndsWith(".SVG") OrElse sdata2.Trim.ToUpper.EndsWith(".PNG")) Then

                                If clsRegister.GetRegistrationStatus("valbedex", False, False, False, "") <> HomeSeerAPI.Enums.REGISTRATION_MODES.Lifetime Then
                                    If sdata2.Trim.ToLower() <> "/about" AndAlso Not sdata2.Trim.ToLower().Contains("/register.html") AndAlso Not sdata2.Trim.ToLower().StartsWith("/json?request=register") Then
                                        If clsRegister.GetRegistrationStatus("valbedex", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.Off Then
                                            state.redirect = "/register.html"
                                            Call TCPSendRedirect(state, state.redirect)
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If


                            secondaryAuth = False
                            If Authorized Then secondaryAuth = True
                            If sdata2.Contains("../") Then Authorized = False
                            If Not Authorized Then
                                Call tcp_start_send(state, PageError(RM.GS("UnAuthorized"), "#FF0000", RM.GS("You_must_provide")), True)
                                If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("NOT Authorized exit")
                            ElseIf Not secondaryAuth Then
                                Call tcp_start_send(state, PageError(RM.GS("UnAuthorized"), "#FF0000", "Secondary authorization denies access to this site.(2)"), True)
                                If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("NOT Secondary Authorized exit")
                            Else 'authorized AND Secondary Authorized AND has data

                                ' send default page
                                If Authorized And (sdata2 = "/login") Then
                                    sdata2 = "/"
                                End If
                                If sdata2 = "/" Then
                                    gPageViews = gPageViews + 1
                                    If gStartWithCustom Then
                                        If gCustomPageFile1.ToLower.Contains(".aspx") Then
                                            tmp_pos = InStr(gCustomPageFile1, "?")
                                            If tmp_pos > 0 Then
                                                FormData = Mid(gCustomPageFile1, tmp_pos + 1)
                                            End If
                                            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Calling handle_aspnet for custom web page 1")
                                            handle_aspnet(state, "/" & gCustomPageFile1, FormData, "GET")
                                        ElseIf gCustomPageFile1.ToLower.Contains(".vbs") Or gCustomPageFile1.ToLower.Contains(".asp") Or gCustomPageFile1.ToLower.Contains(".vbh") Or gCustomPageFile1.ToLower.Contains(".vben") Or gCustomPageFile1.ToLower.Contains(".ash") Then
                                            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Calling handle_script for custom web page 1")
                                            handle_script(state, "/" & gCustomPageFile1, True)
                                        Else
                                            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Sending custom web page 1")
                                            TCPSendFile(state, "\" & gCustomPageFile1, False, False)
                                        End If
                                    Else
                                        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Returning status page.")
                                        sdata2 = ""
                                        Dim ds As UserDashboards = gDashboardManager.GetUserDashboards(GetUserID(gLastLoggedInUser))

                                        If (ds IsNot Nothing) Then

                                            Dim dashboard = ds.DefaultDashboard()
                                            If (dashboard IsNot Nothing) Then
                                                sdata2 = "/dashboard.html?dashboard=" & dashboard.Name

                                            End If
                                        End If
                                        If sdata2 = "" Then
                                            sdata2 = "/devices.html"
                                        End If
                                    End If
                                End If
                                If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("tcpserver_Read->get page " & sdata2)
                                gPageViews = gPageViews + 1

                                If state.MYHSClientID = 0 Then
                                    ServerRead_BigCaseStatement(state, handled, header, sdata2, IPLocalAddress.ToString)
                                Else
                                    ServerRead_BigCaseStatement(state, handled, header, sdata2, gHostIP)
                                End If
                                If handled Then GoTo Continue1

                                If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Checking Registered Links")
                                ServerRead_Handle_Registered_Links(state, handled, sdata2)
                                If handled Then GoTo Continue1


                                ' send html file specified
                                If extension = ".HTM" Or extension = ".HTML" Then
                                    TCPSendFile(state, sdata2, False, False)
                                    gPageViews = gPageViews + 1
                                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Sending HTM document exit.")
                                ElseIf extension = ".VBS" Or extension = ".VBH" Then
                                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Calling handle_script for VBS or VBH script - exit.")
                                    handle_script(state, sdata2, True)
                                ElseIf extension = ".ASP" Or extension = ".ASH" Then
                                    gPageViews = gPageViews + 1
                                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Calling handle_script for ASP or ASH script - exit.")
                                    handle_script(state, sdata2, True)
                                ElseIf extension = ".ASPX" Or extension = ".AXD" Or extension = ".ASMX" Then  ' send an aspx page, run as if it was from a custom page
                                    gPageViews = gPageViews + 1
                                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Calling handle_aspnet for ASPX or AXD page - exit.")
                                    handle_aspnet(state, sdata2, FormData, "GET")
                                Else
                                    If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("No match to built-in pages, registered links, or files - exit - sending: " & sdata2)
                                    If sdata2.Contains("?") Then sdata2 = sdata2.Substring(0, sdata2.IndexOf("?"))
                                    TCPSendFile(state, sdata2, False, False)
                                End If

                            End If
                        End If

Continue1:
                    Else
                        If gWebSvrLogErrorsEnabled Then
                            WriteMon("Web Server", " Got data but was not PUT or GET, from: " & IPAddress.ToString & " Data: " & Hdr, "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                        state.workSocket.Shutdown(SocketShutdown.Both)
                        state.workSocket.Close()
                        If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then fDEBUG_SERVER("Not PUT or GET exit")
                    End If
                End If

            End If
            If (gDebug And DebugSwitch.TRACE_SERVER) = DebugSwitch.TRACE_SERVER Then
                fDEBUG_SERVER("-------------------")
                fDEBUG_SERVER("  Read: DONE EXIT")
                fDEBUG_SERVER("-------------------")
                fDEBUG_TRACE("Exit  ServerRead (Index: " + state.index.ToString() + ")")
            End If
        End If
    End Sub
End Class
End Namespace
