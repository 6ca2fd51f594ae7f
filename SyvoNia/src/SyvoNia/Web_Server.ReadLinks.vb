' Reads HTTP request headers into a shared StateObject, routes each request link to the code that
' writes its reply, and builds and processes a page that replaces one device with another.
' ServerRead_GetHeaders splits the raw text into header lines kept in state.hdrs, records
' Content-Length and any multipart boundary, and separates out the body.
' ServerRead_BigCaseStatement reads those headers and tries three kinds of match in turn:
' registered pages, device config paths, then four-letter link prefixes. Replace_Device renders
' the replace form from posted pairs, and HandleReplaceDevicePost carries out the swap on submit.
' The "logo" logout link sets gForceLoginPrompt, and ServerRead_DoLoginPrompt clears it after
' sending a Basic challenge.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports Scheduler
Imports HomeSeerAPI

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Scheduler.clsJQuery
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu.clsPageBuilder
Imports System.Web
Imports System.Web.HttpUtility

Namespace SyvoNia
Partial Class Web_Server

    ''' <summary>
    ''' Each branch that sends a reply exits at once. link_handled tells the caller whether this
    ''' method dealt with the link. It is set True up front and reset to False for links longer than
    ''' five characters, or when no case matches. lnk is expected to begin with one leading
    ''' character, normally "/", which is skipped.
    ''' </summary>
    Private Sub ServerRead_BigCaseStatement(ByRef state As StateObject, ByRef link_handled As Boolean, ByRef st As String, ByRef lnk As String, localip As String)

        Dim u As String = ""

        ' control the building of the current page
        confPage.reset()

        Dim combinedstring As String = ""
        Dim combinedstring2 As String = ""

        ' Stays True only on paths that exit before the length test further down, or for short
        ' links that match a four-letter case.
        link_handled = True
        If lnk.Contains("?") = True Then       ' is there a query string?
            combinedstring2 = lnk.Substring(lnk.IndexOf("?") + 1)
            ' Takes the part between the leading character and the "?", for example
            ' "/events.html?x=1" gives "events.html" and a query string of "x=1".
            combinedstring = lnk.Substring(1, lnk.IndexOf("?") - 1)
            System.Web.HttpUtility.ParseQueryString(combinedstring2)
        Else
            combinedstring = lnk.Substring(1)
        End If
        ' htmlpage keeps the original letter case. The lowercased copy below is used only for
        ' matching.
        state.htmlpage = combinedstring
        combinedstring = combinedstring.ToLower()
        ' A bare "help" link is turned into "help.html", so it goes through the ".html" branch
        ' below and the default page builder.
        If combinedstring.ToLower() = "help" Then
            combinedstring = "help.html"
            lnk = lnk.Replace("help", "help.html")
            state.htmlpage = "help.html"
        End If


        ' Does our current link pag name match a registered page 
        Dim pp As Scheduler.PageBuilderAndMenu.clsPageBuilder
        ' Any ".html" link is served by the page registered as "default". Other links are looked
        ' up by the full lowercased link, including the leading "/" and any query string.
        If combinedstring.EndsWith(".html") Then
            pp = Scheduler.PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("default")
        Else
            pp = Scheduler.PageBuilderAndMenu.clsPageBuilder.findRegisteredPage(lnk.ToLower())
        End If


        If pp IsNot Nothing Then


            ' The chosen page builder is told who is asking and which browser is used, from the
            ' first header that starts with "user-agent", before it builds the page.
            pp.PageUserName = state.UserName


            For Each hdr As String In state.hdrs
                If hdr.ToLower().StartsWith("user-agent") Then
                    pp.Browser = hdr
                    Exit For
                End If
            Next


            state.Link = lnk
            Dim webform As String = ""
            ' If the page builder throws, the error text is sent as the page body. The reply is
            ' still written and the method still exits.
            Try
                webform = pp.GetPage(state, combinedstring2)

            Catch ex As Exception
                webform = "Error generating page: " & ex.Message
                Console.WriteLine("Error In web server generating requested page: " & ex.Message)
            End Try


            ' Uses the content type the registered page declares, so non-HTML pages keep their own
            ' type.
            tcpsend_data(state, webform, pp.ContentType)

            Exit Sub

        End If

        ' Expected shape is "device/<ref>/config/<pluginid>". A missing segment or a non-numeric
        ' ref throws, and the empty Catch below lets the link fall through to the prefix cases.
        Dim parts() As String = combinedstring.Split("/"c)
        If parts IsNot Nothing Then
            Select Case parts(0)
                Case "device"
                    Try
                        Dim dvRef As Integer = Convert.ToInt32(parts(1))
                        Select Case parts(2)
                            Case "config"
                                If Not parts(3) Is Nothing Then
                                    'show device config page
                                    Dim pluginId As String = parts(3)
                                    Dim plugin As ModernPluginHolder = gHSPI.GetV2PluginByID(pluginId)
                                    If (plugin.SupportsConfigDevice()) Then
                                        Dim ConfigDevicePage As String = plugin.PluginInterface.GetJuiDeviceConfigPage(dvRef)
                                        Dim _html As String = ""
                                        Try
                                            ' The plugin returns its config page as JSON. It is
                                            ' parsed into a Jui page and cached by device ref on
                                            ' the plugin holder. A parse failure becomes an error
                                            ' message shown in place of the page.
                                            Dim _page As HomeSeer.Jui.Views.Page = HomeSeer.Jui.Views.Page.FromJsonString(ConfigDevicePage)
                                            plugin.DeviceConfigPageCache(dvRef) = _page
                                            _html = _page.ToHtml()
                                        Catch ex As Exception
                                            _html = "Error with device config page JSON: " & ex.Message
                                        End Try
                                        ' The rendered plugin HTML and plugin id are passed
                                        ' through shared fields. The default page builder then
                                        ' builds "plugwrapper.html" around that content.
                                        Global_UtilsVALBEDEX.functions.plugin_html = _html
                                        Global_UtilsVALBEDEX.functions.plugwrapper_pluginid = pluginId
                                        state.htmlpage = "plugwrapper.html"

                                        Dim pb As clsPageBuilder = clsPageBuilder.findRegisteredPage("default")
                                        pb.PageUserName = state.UserName
                                        ' Only the "?..." part is handed on as the query. With no
                                        ' "?" the whole link is passed.
                                        Dim lnk2 = lnk
                                        If lnk2.Contains("?") Then
                                            lnk2 = lnk2.Substring(lnk2.IndexOf("?"))
                                        End If
                                        Dim x As String = pb.GetPage(state, lnk2)

                                        tcpsend_data(state, x, "text/html")
                                        Exit Sub
                                    End If

                                End If
                        End Select
                    Catch ex As Exception
                    End Try


                Case Else

            End Select
        End If


        ' Longer links are marked unhandled even if a prefix case below matches and replies, for
        ' example "/garbage" runs a collection but reports False.
        If (lnk.Length > 5) Then
            link_handled = False
        End If

        ' Matches on the four characters after the leading "/", so "/replace" and "/repl" both
        ' select "repl".
        Select Case Mid(lnk, 2, 4).ToLower()
            Case "garb"
                Console.WriteLine("Performing a garbage collection")
                GC.Collect()
                Exit Sub

            Case "blan"
                tcpsend_data(state, "&nbsp;", "text/html")
                Exit Sub

            ' Reached only when no "default" page is registered. Otherwise "help" was already
            ' served through the ".html" branch.
            Case "help"
                state.redirect = "help.html"
                TCPSendRedirect(state, state.redirect)
                Exit Sub

            Case "logo"
                ' check for basic authentication
                If state.hdrs.Count > 0 Then
                    Dim hcnt As Short
                    ' Headers are indexed from 1 to Count here. Only the first Basic Authorization
                    ' header is removed, and the loop stops after that removal.
                    For hcnt = 1 To state.hdrs.Count
                        u = state.hdrs(hcnt).ToString
                        If u.ToUpper.Contains("AUTHORIZATION") Then
                            If InStr(1, UCase(u), "BASIC") Then
                                state.hdrs.Remove(hcnt)
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Logging out clears the shared last-user record, the per-request identity and
                ' rights, and forces the next request to prompt for login. state.hdrs is then
                ' dropped entirely.
                gLastLoggedInUser = ""
                SetCurrentUserObj(gLastLoggedInUser)
                state.UserName = ""
                state.UserRights = 0
                gForceLoginPrompt = True
                Global_Vars.gNeedToLogIn = True
                state.hdrs = Nothing
                state.redirect = "devices.html"
                TCPSendRedirectAndClearRemoteLicenseCookie(state, state.redirect)

                Exit Sub

            Case "evdr"
                state.redirect = "events.html"
                TCPSendRedirect(state, state.redirect)
                Exit Sub

            ' Renders the replace page with no status message.
            Case "repl"
                tcpsend_data(state, Replace_Device(confPage, state, ""), "text/html")
                Exit Sub

            Case "vorm"
                state.redirect = "setup.html"
                TCPSendRedirect(state, state.redirect)
                Exit Sub
        End Select
        ' No prefix matched, so the caller must handle the link itself.
        link_handled = False

    End Sub

    ''' <summary>
    ''' Builds the device replace page into confPage and returns the finished HTML. Any device refs
    ''' already posted in state are checked against DeviceListSL. Each device picked in one list is
    ''' masked out of the other list, so one device cannot be chosen as both the deleted one and the
    ''' kept one.
    ''' </summary>
    Friend Function Replace_Device(ByRef confPage As confPageBuilder, ByRef state As StateObject, Optional ByVal Status As String = "") As String
        Dim stb As New Text.StringBuilder
        Dim i As Integer, b As Integer
        Dim tdv As Classes.DeviceClass = Nothing
        Dim okd As DeviceClass = Nothing
        Dim keepd As DeviceClass = Nothing
        Dim gotDeleteRef As Integer = -1
        Dim gotMoveRef As Integer = -1


        Dim dv1Pairs() As Pair
        Dim dv2Pairs() As Pair

        stb.Append(confPage.AddTitleBar("Device Replace", state.UserName, False))

        If Status <> "" Then
            stb.Append("<br>" & vbCrLf)
            stb.Append(Web_UI_Util.HTML_Font("", "", "errormessage"))
            stb.Append(Status)
            stb.Append("</font>")
            stb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
        End If

        'Check to see what the user did. 
        Try
            ' Val yields 0 for blank or non-numeric values. The scan stops early once both fields
            ' hold positive refs.
            For i = 0 To state.lPairs - 1
                If state.tPair(i).Name.ToLower = "replace_delete" Then
                    gotDeleteRef = Val(state.tPair(i).Value.Trim)
                ElseIf state.tPair(i).Name.ToLower = "replace_keep" Then
                    gotMoveRef = Val(state.tPair(i).Value.Trim)
                End If
                If (gotDeleteRef > 0) And (gotMoveRef > 0) Then
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        ' A posted ref is kept only if DeviceListSL holds it under the key "K" plus the ref.
        ' Otherwise it becomes 0, which matches the empty first choice.
        If gotDeleteRef > 0 Then
            Try
                okd = DeviceListSL("K" + gotDeleteRef.ToString)
            Catch ex As Exception
                okd = Nothing
            End Try
            If okd Is Nothing Then
                gotDeleteRef = 0
            End If
        End If
        If gotMoveRef > 0 Then
            Try
                keepd = DeviceListSL("K" + gotMoveRef.ToString)
            Catch ex As Exception
                keepd = Nothing
            End Try
            If keepd Is Nothing Then
                gotMoveRef = 0
            End If
        End If

        ' Device labels are built while DeviceListSync is locked. Null location and name fields
        ' are replaced with "" on the device objects themselves.
        Dim sort1 As New SortedList
        Dim RDC1 As RDC
        Dim tmpstr1 As String = ""
        SyncLock DeviceListSync.SyncRoot
            For i = 0 To DeviceListSync.Count - 1
                tdv = DeviceListSync.GetByIndex(i)
                If tdv Is Nothing = False Then
                    tmpstr1 = ""
                    If tdv.HSLocation Is Nothing Then tdv.HSLocation = ""
                    If tdv.HSLocation2 Is Nothing Then tdv.HSLocation2 = ""
                    If tdv.HSName Is Nothing Then tdv.HSName = ""
                    ' Label order depends on the location settings, for example Location
                    ' "Kitchen", Location2 "First" and name "Lamp" give "Kitchen First Lamp" when
                    ' both flags are on. An empty location or name is padded with eight spaces.
                    If bUseLocation2 Then
                        If bLocationFirst Then
                            If tdv.HSLocation.Trim = "" Then
                                tmpstr1 += "        "
                            Else
                                tmpstr1 += tdv.HSLocation.Trim + " "
                            End If

                            tmpstr1 += tdv.HSLocation2.Trim + " "
                        Else
                            If tdv.HSLocation2.Trim = "" Then
                                tmpstr1 += "        "
                            Else
                                tmpstr1 += tdv.HSLocation2.Trim + " "
                            End If

                            tmpstr1 += tdv.HSLocation.Trim + " "
                        End If
                    Else
                        If tdv.HSLocation.Trim = "" Then
                            tmpstr1 += "        "
                        Else
                            tmpstr1 += tdv.HSLocation.Trim + " "
                        End If

                    End If

                    If tdv.HSName.Trim = "" Then
                        tmpstr1 += "        "
                    Else
                        tmpstr1 += tdv.HSName
                    End If

                    RDC1 = New RDC
                    RDC1.dvRef = tdv.HSRef
                    RDC1.key = tmpstr1
                    Try
                        ' The key adds "-" and the ref, so two devices with the same label both
                        ' get an entry. A failed Add is ignored and that device is left out.
                        sort1.Add(tmpstr1 & "-" & tdv.HSRef.ToString, RDC1)
                    Catch ex As Exception

                    End Try
                End If
            Next
        End SyncLock

        ' The upper bound is Count. Slot 0 is the empty choice with value "0", and slots 1 to
        ' Count hold the sorted devices.
        ReDim dv1Pairs(sort1.Count)
        ' The two lists start identical. They differ only where a device is picked in the other
        ' list.
        ReDim dv2Pairs(sort1.Count)
        dv1Pairs(0).Name = ""
        dv1Pairs(0).Value = "0"
        dv2Pairs(0).Name = ""
        dv2Pairs(0).Value = "0"
        For i = 0 To sort1.Count - 1
            RDC1 = sort1.GetByIndex(i)

            If RDC1 Is Nothing = False Then
                dv1Pairs(i + 1).Name = RDC1.key
                dv1Pairs(i + 1).Value = RDC1.dvRef.ToString
                dv2Pairs(i + 1).Name = RDC1.key
                dv2Pairs(i + 1).Value = RDC1.dvRef.ToString
                ' The device chosen for deletion is replaced by a dashed entry with value -1 in
                ' the keep list. The chosen keep device is replaced the same way in the delete
                ' list.
                If gotDeleteRef = RDC1.dvRef Then
                    b = i + 1
                    dv2Pairs(i + 1).Name = "-------------------------"
                    dv2Pairs(i + 1).Value = "-1"
                End If
                If gotMoveRef = RDC1.dvRef Then
                    b = i + 1
                    dv1Pairs(i + 1).Name = "-------------------------"
                    dv1Pairs(i + 1).Value = "-1"
                End If
            End If
        Next

        ' The hidden "ref_page" value of "repl" goes with the post. The field names
        ' "replace_delete", "replace_keep" and "replace_submit" are the ones read back by the pair
        ' scans.
        stb.Append(FormStart("replace_form", "replace_form", "post"))
        stb.Append(Web_UI_Util.AddHidden("ref_page", "repl"))
        stb.Append(Web_UI_Util.HTML_StartTable(1, 0, 100, , "full_width_table"))
        ' The help tooltip row is shown only when there is no status message.
        If Status.Trim() = "" Then
            stb.Append(Web_UI_Util.HTML_StartRow)
            stb.Append(Web_UI_Util.HTML_StartCell("", 3, HTML_Align.LEFT))
            Dim tt1 As New Scheduler.clsJQuery.jqToolTip("Use to replace an existing device with a newly added device such as when a device is replaced due to a hardware failure.")
            stb.Append(tt1.build())
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If
        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn"))
        stb.Append(RM.GS("to_be_delete"))
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn"))
        stb.Append(RM.GS("take_place"))
        stb.Append("</td>")
        stb.Append(Web_UI_Util.HTML_StartCell("tablecolumn"))

        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(Web_UI_Util.HTML_StartRow)
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.CENTER))

        Dim de1 As New clsJQuery.jqDropList("replace_delete", "", True)
        de1.autoPostBack = False
        For i = 0 To UBound(dv1Pairs)
            de1.AddItem(dv1Pairs(i).Name, dv1Pairs(i).Value, False)
        Next
        stb.Append(de1.Build)

        stb.Append("</td>")
        ' keep column
        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.CENTER))
        Dim de2 As New clsJQuery.jqDropList("replace_keep", "", True)
        de2.autoPostBack = False
        For i = 0 To UBound(dv2Pairs)
            de2.AddItem(dv2Pairs(i).Name, dv2Pairs(i).Value, False)
        Next
        stb.Append(de2.Build)
        stb.Append("</td>")

        stb.Append(Web_UI_Util.HTML_StartCell("tablecell", 1, HTML_Align.CENTER))
        Dim jb As New Scheduler.clsJQuery.jqButton("replace_submit", "Replace", "", True)

        jb.stayOnPage = False
        stb.Append(jb.Build)

        stb.Append("</td>")


        stb.Append("</tr>" & vbCrLf)
        stb.Append("</table>" & vbCrLf)
        stb.Append("</form>" & vbCrLf)

        ' The table is added as the body of confPage, which builds the full page around it.
        confPage.AddBody(stb.ToString)
        Return confPage.BuildPage()
    End Function

    ''' <summary>
    ''' Returns the status text for the replace page, or "" when there is nothing to report. The
    ''' kept device's data survives under the deleted device's ref, for example delete 12 and keep
    ''' 57 leave one device with 57's settings at ref 12.
    ''' </summary>
    Private Function HandleReplaceDevicePost(ByRef state As StateObject) As String
        Dim errstr As String
        Dim deldv As Classes.DeviceClass = Nothing
        Dim keepdv As DeviceClass = Nothing
        Dim gotDeleteRef As Integer = -1
        Dim gotMoveRef As Integer = -1
        Dim gotSubmit As Boolean = False


        ' Same field names as the form built by Replace_Device. The submit flag is set only when
        ' the button's pair is present.
        If state.lPairs > 0 Then
            For i As Integer = 0 To state.lPairs - 1
                Select Case state.tPair(i).Name.ToLower
                    Case "replace_delete"
                        gotDeleteRef = Val(state.tPair(i).Value.Trim)
                    Case "replace_keep"
                        gotMoveRef = Val(state.tPair(i).Value.Trim)
                    Case "replace_submit"
                        gotSubmit = True
                End Select
            Next
        End If
        ' Refs not found in DeviceListSL become 0, so the checks below treat them like an empty
        ' choice.
        If gotDeleteRef > 0 Then
            Try
                deldv = DeviceListSL("K" + gotDeleteRef.ToString)
            Catch ex As Exception
                deldv = Nothing
            End Try
            If deldv Is Nothing Then
                gotDeleteRef = 0
            End If
        End If
        If gotMoveRef > 0 Then
            Try
                keepdv = DeviceListSL("K" + gotMoveRef.ToString)
            Catch ex As Exception
                keepdv = Nothing
            End Try
            If keepdv Is Nothing Then
                gotMoveRef = 0
            End If
        End If


        If gotSubmit = True Then
            ' The first test also rules out both choices being 0. In that case the equality branch
            ' below reports "cannot be the same". A -1 from a dashed entry matches no branch and
            ' returns "".
            If gotMoveRef <> gotDeleteRef And gotMoveRef > 0 And gotDeleteRef > 0 Then
                If (Not keepdv Is Nothing) And (Not deldv Is Nothing) Then
                    Dim tempdv As New Classes.DeviceClass

                    ' The kept device's data is copied into a new object first, because keepdv
                    ' itself is removed below.
                    CopyDeviceClass(tempdv, keepdv)

                    ' The deleted device's ref is saved before removal, so the copy can take it
                    ' over.
                    Dim iref As Integer = deldv.HSRef
                    Try
                        RemoveDeviceFromHomeSeer(deldv)
                        deldv = Nothing
                    Catch ex As Exception

                    End Try

                    tempdv.HSRef = iref

                    iref = keepdv.HSRef
                    Try
                        ' Both originals are removed before the copy is added back as a new
                        ' device. Removal errors are ignored and the add still runs.
                        RemoveDeviceFromHomeSeer(keepdv)
                        keepdv = Nothing
                    Catch ex As Exception

                    End Try
                    ' The new device is added to the device list and then written to the database.
                    ' Voice commands are rebuilt afterwards.
                    DV_Request(Classes.DeviceList_Request.AddNewDevice, tempdv)
                    AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Update_Device_In_DB, tempdv, tempdv.HSRef)
                    gSpeech.CreateVoiceCommands()
                    ' Clearing the posted pairs makes the next render of the replace page start
                    ' with no selections.
                    state.lPairs = 0
                    confPage.divToUpdate.Add("errormessage", "Done")
                    errstr = "Done - Please verify the change made."
                ElseIf keepdv Is Nothing Then
                    errstr = "The device to be kept could not be found in the system. (Was it removed?)"
                ElseIf deldv Is Nothing Then
                    errstr = "The device to be deleted at the end of the operation could not be found in the system. (Was it removed already?)"
                Else
                    errstr = ""
                End If
            ElseIf gotMoveRef = gotDeleteRef Then
                errstr = "Your Keep and Delete devices cannot be the same."
            ElseIf gotMoveRef = 0 Then
                errstr = "Please specify the device you wish to keep."
            ElseIf gotDeleteRef = 0 Then
                errstr = "Please specify the device that will be deleted at the end of the operation."
            Else
                errstr = ""
            End If
        Else
            errstr = ""
        End If

        Return errstr
    End Function

    ''' <summary>
    ''' Sends a raw "401" reply with a Basic challenge, then a default HTML header. Clears the
    ''' forced-login flag set by logout. Errors are logged only when debugging is on.
    ''' </summary>
    Private Sub ServerRead_DoLoginPrompt(ByRef state As StateObject)

        Dim u As String = ""
        Try
            Dim remoteip As System.Net.IPAddress = CType(state.workSocket.RemoteEndPoint, System.Net.IPEndPoint).Address

            gLcnt = gLcnt + 1
            ' gLcnt is bumped so each challenge names a new realm, for example "HomeSeer1" and
            ' then "HomeSeer2". Credentials a browser stored for an earlier realm then do not
            ' match.
            u = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=" & Chr(34) & "HomeSeer" & gLcnt.ToString & Chr(34) & vbCrLf & vbCrLf
            state.DevBookmark = 0
            Send(state, u)
            TCPSendDefaultHeader(state, "HTML")
            gForceLoginPrompt = False
        Catch ex As Exception
            If gDebug > 0 Then
                Call WriteMon("Error", "DoLoginPrompt exception, " & ex.Message)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Fills state.hdrs with the request's header lines and sets GotLine once the blank line ending
    ''' the headers is seen. datap gets the body text and dataByteBuffer the matching raw bytes.
    ''' HeadLen is counted only from headers stored by earlier reads.
    ''' </summary>
    Private Sub ServerRead_GetHeaders(ByRef state As StateObject, ByRef GotLine As Boolean, ByRef datap As String, ByRef strData As String, ByRef HeadLen As Integer, ByRef dataByteBuffer As Byte())

        Dim u As String = ""
        Dim p1 As Integer
        Dim p2 As Integer
        Dim tl As Integer
        Dim hbuf As String = ""
        Dim multipart As Boolean = False

        ' Any error inside this method is skipped and execution goes on with the next statement.
        On Error Resume Next

        GotLine = False
        HeadLen = 0

        ' A boundary saved by an earlier read marks a multipart post whose headers have already
        ' been parsed.
        If Not String.IsNullOrEmpty(state.boundary) Then
            multipart = True
        End If


        ' A blank entry already in state.hdrs means an earlier read finished the headers.
        If state.hdrs.Count > 0 Then
            For Each u In state.hdrs
                If String.IsNullOrEmpty(u) Then u = ""
                If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                    If Not multipart Then
                        fDEBUG_SERVER("Read_Headers: Header=" & u)
                    End If
                End If
                HeadLen = HeadLen + u.Length
                If u = "" Then
                    GotLine = True
                    If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Headers: Got All Headers")
                End If
            Next
        End If

        ' For a multipart post, or once the headers are complete, the whole chunk is body. The raw
        ' bytes are copied in the second case only.
        If multipart = True Then
            datap = strData
            Exit Sub
        ElseIf GotLine = True Then
            datap = strData
            If state.bytesRead > 0 Then
                ReDim dataByteBuffer(state.bytesRead - 1)
                Array.Copy(state.buffer, dataByteBuffer, state.bytesRead)
            End If
            Exit Sub
        End If
        ' Pick up the headers
        If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then fDEBUG_SERVER("Read_Headers: Getting Headers")
        ' Splits on CRLF from 1-based position p1. A trailing line with no CRLF is not stored and
        ' waits for the next read.
        p1 = 1
        Do
            p2 = InStr(p1, strData, vbCrLf)
            If p2 <> 0 Then
                hbuf = Mid(strData, p1, p2 - p1)
                state.hdrs.Add(hbuf)

                ' Any line that contains "CONTENT-LENGTH" counts. The value is read with Val after
                ' the first colon.
                tl = InStr(1, UCase(hbuf), "CONTENT-LENGTH")
                'find lenght
                If tl <> 0 Then
                    tl = InStr(1, hbuf, ":")
                    state.post_len = Convert.ToInt32(Val(Mid(hbuf, tl + 1).Trim))
                End If

                tl = InStr(1, UCase(hbuf), "CONTENT-TYPE")
                If tl <> 0 Then
                    tl = InStr(1, hbuf, ":")
                    If tl <> 0 Then
                        ' Assumes one space after the colon. "MULTIPART/FORM-DATA;" is 20
                        ' characters, so the search for "boundary=" starts past it, and the
                        ' boundary is the text after those 9 characters.
                        If Mid(hbuf, tl + 2).ToUpper().StartsWith("MULTIPART/FORM-DATA;") Then
                            'OK, Do we find out boundary= string?
                            tl = InStr(tl + 20, hbuf.ToLower(), "boundary=")
                            If (tl <> 0) Then
                                state.boundary = Mid(hbuf, tl + 9).Trim()
                                If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                                    fDEBUG_SERVER("Read_Headers: MultiPart Form Data Boundary: " & state.boundary)
                                End If
                            End If
                        End If
                    End If
                End If


                If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                    fDEBUG_SERVER("Read_Headers: Processing...|||" & hbuf & "|||")
                End If
                ' The empty line ends the headers. datap takes up to post_len characters after its
                ' CRLF.
                If hbuf = "" Then
                    GotLine = True
                    datap = Mid(strData, p2 + 2, state.post_len)
                    ' p2 is the 1-based position of the blank line's CR, so the body starts at
                    ' 0-based byte p2 + 1. For example, "GET / HTTP/1.1" plus two CRLFs and "abc"
                    ' has bytesRead 21 and p2 17, giving 3 bytes copied from index 18. This
                    ' assumes one byte per header character.
                    ReDim dataByteBuffer(state.bytesRead - (p2 + 2))
                    Array.Copy(state.buffer, p2 + 1, dataByteBuffer, 0, dataByteBuffer.Length)

                    If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                        If (String.IsNullOrEmpty(datap)) Then
                            fDEBUG_SERVER("Read_Headers: No Data")
                        End If
                    End If

                    Exit Do
                End If
                p1 = p2 + 2
            End If
        Loop Until p2 = 0
    End Sub

End Class
End Namespace
