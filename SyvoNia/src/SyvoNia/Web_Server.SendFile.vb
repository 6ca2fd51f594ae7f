Imports System.IO
Imports System.Net.Sockets
Imports System.Net.Mime
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports System.Web
Imports System.Management
Imports System.Collections.Generic

Namespace SyvoNia
Partial Class Web_Server


#Region " Static variables "

#End Region


#Region " Server functions "

    Public Sub TCPSendFile(ByRef state As Scheduler.StateObject, ByRef fname As String, Optional ByVal headeronly As Boolean = False, Optional ByVal absolute_path As Boolean = False)

        Dim sFullPath As String = ""
        Dim sHdr As New System.Text.StringBuilder
        Dim sLCASE As String = fname.ToLower
        Dim last_modified As Date
        Dim bIsRangeContent As Boolean
        Dim RangeBuffer As Byte()
        Dim ContentLength As Integer
        Dim iTailResult As Integer
        sLCASE = fname.ToUpper

        'how can be prevent an endless loop where a requested file is always loaded even if it does not exist?

        If sLCASE = "LOGOUT" Then Exit Sub 'this is handled more deeply

        Try
            If absolute_path = True Then
                sFullPath = fname
            Else
                sFullPath = gExePath & "\html" & fname
                sFullPath = HttpUtility.UrlDecode(sFullPath, WebEncoding)
                sFullPath = FixPath(sFullPath.Replace("/", "\"))

                If sFullPath.Contains("?") Then
                    sFullPath = sFullPath.Substring(0, sFullPath.IndexOf("?"))
                End If

                If gWebAllowFileAccess = 0 AndAlso Not IsUnderFolder(sFullPath, FixPath(gExePath & "\html")) Then
                    'only allow folders back that stay within the html folder, as user defined webpages store their own images in a folder alongside their page
                    GoTo SendErrorPage
                End If
            End If

            If Not File.Exists(sFullPath) Then
                If Not errorPages.Contains(sFullPath) Then
                    WriteMon("Warning", "File does not exist: " & sFullPath)
                    errorPages.Add(sFullPath)
                End If
                GoTo SendErrorPage
            End If
        Catch ex As Exception
            WriteMon("ERROR", "InTCPSendFile: " & ex.Message)
            GoTo SendErrorPage
        End Try

        Dim sRange As String = ""
        If sLCASE.Contains(".JS") Or sLCASE.Contains(".CSS") Or sLCASE.Contains(".MP4") Then
            last_modified = File.GetLastWriteTime(sFullPath)

            ' Find modified-since header
            For Each header As String In state.hdrs
                If header.ToLower.Contains("if-modified-since") Then
                    ' Check if we should send the file
                    Dim cached_date As Date = Now
                    Try
                        cached_date = Date.Parse(header.Substring(header.IndexOf(":") + 1))
                    Catch ex As Exception

                    End Try

                    Dim compare_file_time As New Date(last_modified.Year, last_modified.Month, last_modified.Day, last_modified.Hour, last_modified.Minute, last_modified.Second)
                    Dim compare_cache_time As New Date(cached_date.Year, cached_date.Month, cached_date.Day, cached_date.Hour, cached_date.Minute, cached_date.Second)

                    If compare_file_time.CompareTo(compare_cache_time) <= 0 Then

                        ' Return a 304 Not Modified
                        sHdr.Append("HTTP/1.1 304 OK" & vbCrLf)
                        sHdr.Append("Server: HomeSeer" & vbCrLf)
                        sHdr.Append(vbCrLf)

                        Me.tcp_start_send(state, sHdr.ToString, True)

                        Exit Sub
                    End If
                ElseIf header.ToLower.Contains("range") Then
                    sRange = header
                End If
            Next
        End If
        Dim sHtml As String = ""
        'store the contents of the file in a buffer for special processing
        Dim sFound As Boolean = False
        Dim byteBuffer As Byte()
        Dim FileLen As Integer

        Try
            Dim sI As New System.IO.FileInfo(sFullPath)
            FileLen = CInt(sI.Length)
            If FileLen = 0 Then
                GoTo SendErrorPage
            End If
        Catch ex As Exception
            GoTo SendErrorPage
        End Try

        'for HTML (EDITOR) we need to process special keywords.
        Select Case IO.Path.GetExtension(sFullPath).ToLower
            Case ".html"
                Try
                    byteBuffer = My.Computer.FileSystem.ReadAllBytes(sFullPath)
                Catch ex As Exception
                    WriteMon("Error reading file(1) " & sFullPath & ":", ex.Message)
                    GoTo SendErrorPage
                End Try
                sHtml = System.Text.Encoding.Default.GetString(byteBuffer)
                sHtml = TemplateFile(state, sHtml, "", "")
                byteBuffer = System.Text.Encoding.Default.GetBytes(sHtml)

                'get the new length
                FileLen = byteBuffer.Length

                sFound = True
            Case Else
                'nothing to do here
        End Select

        If sRange <> "" Then
            Try
                If Not sFound Then
                    Try
                        SyncLock TCPFileLock
                            byteBuffer = My.Computer.FileSystem.ReadAllBytes(sFullPath)
                        End SyncLock
                    Catch ex As Exception
                        WriteMon("Error reading file(2) " & sFullPath & ":", ex.Message)
                        GoTo SendErrorPage
                    End Try
                End If

                'response from server:
                '   HTTP/1.1 206 Partial Content
                '   Content-Range: bytes 10200-122300/122302
                '   Content-Length: 112101
                '   the portion of the file being sent

                'range header example:
                '   bytes=10200-122300
                'extract the range
                sRange = sRange.Substring(sRange.IndexOf("=") + 1)
                Dim aString() As String = sRange.Split(CChar("-"))
                Dim BeginByte As Integer = Convert.ToInt32(aString(0))
                Dim endByte As Integer
                If aString(1) <> "" Then
                    endByte = Convert.ToInt32(aString(1))

                    'the length of the portion being sent
                    ContentLength = endByte - BeginByte + 1
                    'error checking
                    If ContentLength < 0 Then ContentLength = 0
                    If ContentLength > FileLen Then ContentLength = 0

                    If ContentLength >= 0 Then
                        'copy the range of data to be sent
                        ReDim RangeBuffer(ContentLength - 1)
                        Array.Copy(byteBuffer, BeginByte, RangeBuffer, 0, ContentLength)
                    End If
                    bIsRangeContent = True
                Else
                    'send till the end
                    endByte = byteBuffer.Length - 1
                    If BeginByte = 0 Then
                        ContentLength = byteBuffer.Length
                    Else
                        ContentLength = byteBuffer.Length - BeginByte
                        If ContentLength >= 0 Then
                            'copy the range of data to be sent
                            ReDim RangeBuffer(ContentLength - 1)
                            Array.Copy(byteBuffer, BeginByte, RangeBuffer, 0, ContentLength)
                        End If
                        bIsRangeContent = True
                    End If
                End If

                'send the existing file... but only the portion of the requested range
                sHdr.Append("HTTP/1.1 206 OK" & vbCrLf)
                sHdr.Append("Content-Range: bytes " & BeginByte.ToString & "-" & endByte.ToString & "/" & byteBuffer.Length.ToString & vbCrLf)
                sHdr.Append("Content-Length: " & ContentLength.ToString & vbCrLf)


            Catch ex As Exception
                'response if range request error
                sHdr.Append("HTTP/1.1 200 OK" & vbCrLf)
                sHdr.Append("Content-Length: " & FileLen.ToString & vbCrLf)
            End Try
        Else
            '200 OK
            sHdr.Append("HTTP/1.1 200 OK" & vbCrLf)
            sHdr.Append("Content-Length: " & FileLen.ToString & vbCrLf)
        End If
        sHdr.Append("Server: HomeSeer" & vbCrLf)
        'custom.css and style.css are edited by the user and should not be cached
        If (sLCASE.Contains(".JS") Or sLCASE.Contains(".CSS")) And Not (sLCASE.EndsWith("STYLE.CSS") Or sLCASE.EndsWith("CUSTOM.CSS")) Then
            sHdr.Append("Cache-Control: private" & vbCrLf)
            ' "dd MMM yyyy HH:mm:ss GMT"
            sHdr.Append("Last-Modified: " & last_modified.ToUniversalTime.ToString("dd MMM yyyy HH:mm:ss ") & "GMT" & vbCrLf)
        ElseIf gAllowBrowserImageCaching = True AndAlso (sLCASE.Contains(".JPG") Or sLCASE.Contains(".PNG") Or sLCASE.Contains(".GIF") Or sLCASE.Contains(".SVG")) Then
            sHdr.Append("Cache-Control: private" & vbCrLf)
            ' Expire in 20 years. 
            sHdr.Append("Expires: Sun, 10 Jan 2040 19:20:00 GMT" & vbCrLf)
        Else
            sHdr.Append("Cache-Control: no-cache" & vbCrLf)
            sHdr.Append("Connection: keep-alive" & vbCrLf)
        End If

        sHdr.Append(GetContentType(sLCASE))
        Select Case IO.Path.GetExtension(sFullPath).ToLower
            Case ".zip"
                sHdr.Append("content-disposition: attachment; filename=" & IO.Path.GetFileName(sFullPath) & vbCrLf)
        End Select

        sHdr.Append("Accept-Ranges: bytes" & vbCrLf)
        sHdr.Append(vbCrLf)

        'send the file
        If bIsRangeContent = True Then
            Console.WriteLine("range buffer size: " & RangeBuffer.Length.ToString)
        End If

        state.disconnect += 1
        Send(state, sHdr.ToString)

        If Not headeronly Then
            If bIsRangeContent = True Then
                Send(state, RangeBuffer, RangeBuffer.Length)
                Exit Sub
            End If

            If FileLen > 1000000 AndAlso Not sFound Then 'must send big file via stream to avoid memory overflow!
                Dim remaining As Integer = FileLen
                Dim readsize As Integer = 1000000 '1MB reading window size
                Dim tmpbuf(readsize - 1) As Byte 'read buffer
                SyncLock TCPFileLock
                    Using filein As New System.IO.FileStream(sFullPath, IO.FileMode.Open)
                        Dim bytesread As Integer = filein.Read(tmpbuf, 0, readsize)
                        While bytesread <> 0 'zero at the end of the stream
                            If remaining > readsize Then
                                remaining -= bytesread
                                state.disconnect += 1 'add another send to the queue 
                            Else
                                Debug.Print("expected end, but didnt make: bytesread=" & bytesread & ", remaining=" & remaining)
                                bytesread = remaining 'probably a bug with how i estimate the number of socket sends at the beginning
                                remaining = 0
                            End If
                            Send(state, tmpbuf, bytesread)
                            bytesread = filein.Read(tmpbuf, 0, readsize)
                        End While
                    End Using
                End SyncLock
            Else 'don't read again in shared state if already loaded above
                If Not sFound Then
                    Try
                        SyncLock TCPFileLock
                            byteBuffer = ReadBytesShared(sFullPath)
                        End SyncLock
                    Catch ex As Exception
                        WriteMon("Error reading file(3) " & sFullPath & ":", ex.Message)
                        GoTo SendErrorPage
                    End Try
                End If
                Send(state, byteBuffer, byteBuffer.Length)
            End If
        End If
        Exit Sub

SendErrorPage:
        Try
            If File.Exists(FixPath(gExePath & "\html\error.html")) Then
                Dim pageBuilder As Scheduler.PageBuilderAndMenu.clsPageBuilder = Scheduler.PageBuilderAndMenu.clsPageBuilder.findRegisteredPage("default")
                If pageBuilder IsNot Nothing Then
                    pageBuilder.PageUserName = state.UserName
                    For Each header As String In state.hdrs
                        If header.ToLower.StartsWith("user-agent") Then
                            pageBuilder.Browser = header
                            Exit For
                        End If
                    Next
                    state.Link = "error.html"
                    state.htmlpage = "error.html"
                    Dim sPage As String = ""
                    Try
                        sPage = pageBuilder.GetPage(state, "errorcode=404")
                    Catch ex As Exception
                        sPage = "Error generating page: " & ex.Message
                    End Try
                    sHdr.Append("HTTP/1.0 404 OK" & vbCrLf)
                    sHdr.Append("Server: HomeSeer" & vbCrLf & vbCrLf)
                    tcpsend_data(state, sPage, pageBuilder.ContentType)
                    Exit Sub
                End If
                sHdr.Append("HTTP/1.0 500 OK" & vbCrLf)
                sHdr.Append("Server: HomeSeer" & vbCrLf & vbCrLf)
                sHdr.Append("<HTML><h2>404 Bad Request: Internal server error</h2></HTML>" & vbCrLf)
                Me.tcp_start_send(state, sHdr.ToString, True)
                Exit Sub
            End If
            sHdr.Append("HTTP/1.0 404 OK" & vbCrLf)
            sHdr.Append("Server: HomeSeer" & vbCrLf & vbCrLf)
            sHdr.Append("<HTML><h2>404 Bad Request: " & HttpUtility.HtmlEncode(fname) & "</h2></HTML>" & vbCrLf)
            sHdr.Append(TextFileToString(sOEM & "tail.htm", False, iTailResult, False))
            Me.tcp_start_send(state, sHdr.ToString, True)
            fDEBUG_TRACE("Exit TCPSendFile->BAD REQUEST " & fname)
        Catch ex As Exception
        End Try
    End Sub

#If False Then ' second copy of IsUnderFolder: the callers use the one in Web_Server.ServerPost.vb
    Private Function IsUnderFolder(ByVal filePath As String, ByVal folder As String) As Boolean
        Dim fullFolder As String = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim fullPath As String = IO.Path.GetFullPath(filePath)
        Return fullPath.StartsWith(fullFolder, StringComparison.OrdinalIgnoreCase)
    End Function
#End If

    Private Function ReadBytesShared(ByVal filename As String) As Byte()
        Dim sharedFile As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim from_file(CInt(sharedFile.Length - 1)) As Byte
        sharedFile.Read(from_file, 0, CInt(sharedFile.Length))
        sharedFile.Close()
        Return from_file
    End Function

    Public Function IncludeRawFiles(ByVal source_text As String) As String
        ' includes raw files in the middle of the content
        ' {{includefileraw filename}}

        Dim sFileName As String = ""

        Try

            Dim workingString As String = source_text


            Do While workingString.Contains("{{includefileraw")

                Dim sFirstPart As String

                ' Save first part
                sFirstPart = workingString.Substring(0, workingString.IndexOf("{{includefileraw"))
                workingString = workingString.Substring(workingString.IndexOf("{{includefileraw"))

                sFileName = workingString

                ' Find the end of the command
                workingString = workingString.Substring(workingString.IndexOf("}}") + 2)

                sFileName = sFileName.Substring(16, sFileName.IndexOf("}}") - 16).Trim

                Dim DataHTML As String = System.IO.File.ReadAllText(FixPath(gExePath & "\html\" & sFileName))

                Dim stb As New StringBuilder
                stb.Append(sFirstPart)
                stb.Append(DataHTML)
                stb.Append(workingString)

                workingString = stb.ToString

            Loop

            Return workingString

        Catch ex As Exception
            Dim errString As String = "Error including file '" & sFileName & "' :" & ex.Message
            source_text = errString
            Console.WriteLine("Error in IncludeRawFiles: " & ex.Message)
        End Try

        Return source_text

    End Function

    Public Function TemplateFile(ByRef state As Scheduler.StateObject, ByVal stFileContents As String, ByVal querystring As String, Optional ByVal filename As String = "") As String

        SyncLock templateLock


            Dim extra_text As String = ""

            If StringIsNullOrEmpty(filename) Then
                Global_UtilsVALBEDEX.functions.filename = ""
            Else 'remove directory
                filename = IO.Path.GetFileName(filename)
                Global_UtilsVALBEDEX.functions.filename = filename
            End If
            Try
                If state.UserName <> "" Then
                    If Not Global_UtilsVALBEDEX.functions.FiltersList.ContainsKey(state.UserName) Then
                        Dim filter As New Global_UtilsVALBEDEX.functions.filterssave
                        filter.user = state.UserName
                        Try
                            Global_UtilsVALBEDEX.functions.FiltersList.TryAdd(state.UserName, filter)
                        Catch ex As Exception
                        End Try
                    End If
                End If
                If state.UserName <> "" Then
                    Global_UtilsVALBEDEX.functions.user = state.UserName
                End If
                Global_UtilsVALBEDEX.functions.queries.Clear()
                If querystring <> "" Then
                    Dim nvp As Specialized.NameValueCollection = Nothing
                    nvp = HttpUtility.ParseQueryString(querystring)
                    If nvp IsNot Nothing Then
                        Try
                            If nvp.Count > 0 Then
                                For Each k As String In nvp
                                    If Global_UtilsVALBEDEX.functions.queries.ContainsKey(k) Then Global_UtilsVALBEDEX.functions.queries.Remove(k)
                                    Global_UtilsVALBEDEX.functions.queries.Add(k, nvp(k))
                                Next
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End If
                stFileContents = IncludeRawFiles(stFileContents)
                Dim local As String = GetHeaderByName(state, "sessionlocal")
                If local <> "" Then
                    Try
                        Global_UtilsVALBEDEX.functions.current_session = local
                    Catch ex As Exception

                    End Try
                End If

                Dim oTemplate As Scriban.Template = Scriban.Template.Parse(stFileContents)
                If oTemplate.HasErrors Then
                    extra_text = "Template parse error: " & oTemplate.Messages(0).Message
                    WriteMon("Error", "Template parse error: " & oTemplate.Messages(0).Message)
                End If

                Dim scrib_norm As Scriban.TemplateContext = Global_UtilsVALBEDEX.GetDefautlTemplate(state)
                If scrib_norm IsNot Nothing Then
                    scrib_norm.LoopLimit = 10000
                    stFileContents = oTemplate.Render(scrib_norm)
                End If

            Catch ex As Exception
                extra_text = extra_text & "Problem parsing HTML: " & ex.Message
                WriteMon("Warning", "Problem parsing HTML: " & ex.Message & " Querystring: " & querystring)

            End Try

            Return extra_text & stFileContents


        End SyncLock


    End Function

    Friend Function PageError(ByRef Error_Renamed As String, ByRef clr As String, ByRef info As String) As Object
        'output an error message

        Dim page As New System.Text.StringBuilder

        On Error Resume Next

        page.Append("<html><head></head><body>")
        page.Append("<p><table width=""100%"" border=""2"" cellspacing=""0"" cellpadding=""30"">")
        page.Append("<tr><td bgcolor=""" & clr & """ align=""center"">")
        page.Append("<b><font size=""7"">" & Error_Renamed & "</font></b>")
        page.Append("</td></tr></table></p>")
        page.Append("<center>")
        page.Append(info)
        page.Append("</body></html>")
        Return page.ToString

    End Function

    Public Sub GetFormData(ByVal sFormData As String, ByRef state As Scheduler.StateObject)
        Dim sTmp As String
        Dim index As Integer
        Dim index2 As Integer
        Dim lLen As Integer
        Dim tmp As Integer
        Dim boundary As String = ""
        Dim vMP() As String
        Dim i As Integer
        Dim endIndex As Integer

        On Error Resume Next
        index = 1
        state.lPairs = 0

        If String.IsNullOrEmpty(sFormData) Then sFormData = ""
        fDEBUG_SERVER("GetFormData: Processing Form Data of length: " & sFormData.Length.ToString & " from Index=" & state.index.ToString)

        If String.IsNullOrEmpty(state.boundary) Then
            For Each sIn1 As String In state.hdrs
                sTmp = sIn1

                sTmp = sTmp.ToLower
                If InStr(sTmp, "multipart/form-data") <> 0 Then
                    index2 = InStr(sTmp, "=")
                    If index2 <> 0 Then
                        boundary = Mid(sIn1, index2 + 1)
                        Exit For
                    End If
                End If
            Next
        Else
            boundary = state.boundary
            state.boundary = ""
        End If

        Dim colPairs As New List(Of Pair)
        If Not String.IsNullOrEmpty(boundary) Then
            ' this is multipart
            sTmp = state.post_data.ToString
            index2 = InStr(sTmp, boundary)
            If index2 = 0 Then
                ' for some reason, the boundary was stripped out
                ' try to determine it from the formdata itself
                vMP = sFormData.Split(New String() {boundary}, StringSplitOptions.None)
            Else
                sTmp = Mid(sTmp, index2)
                vMP = sTmp.Split(New String() {boundary}, StringSplitOptions.None)
            End If

            fDEBUG_SERVER("GetFormData: Parts=" & vMP.Length.ToString & ", Boundary=[" & boundary & "]")

            For i = 0 To UBound(vMP)
                Dim noob As New Pair
                index2 = InStr(vMP(i), vbCrLf & vbCrLf)
                sTmp = Mid(vMP(i), 1, index2 - 1)

                ' watch out for vbkey pair being stuck into the header
                If sTmp.Contains(vbCrLf) Then
                    Dim temp As String = sTmp
                    Dim found As Boolean = False
                    ' if there is a "name=" then assume we have part of our form data
                    For Each x As String In sTmp.Split(CChar(vbCr))
                        sTmp = x
                        If String.IsNullOrEmpty(sTmp) Then
                            Continue For
                        End If
                        If sTmp.ToLower.Contains("name=") Then
                            found = True
                            Exit For
                        End If
                    Next
                    If Not found Then
                        ' restore to original value
                        sTmp = temp
                    End If
                End If

                index = InStr(sTmp, "name=")
                If index <> 0 Then
                    sTmp = Mid(sTmp, index + 5)
                    sTmp = sTmp.Replace("""", "")
                    noob.Name = sTmp
                Else
                    noob.Name = sTmp
                End If
                If String.IsNullOrEmpty(noob.Name) Then noob.Name = ""
                noob.Name = noob.Name.Replace(vbCr, "")
                noob.Name = noob.Name.Replace(vbLf, "")

                sTmp = Mid(vMP(i), index2 + 4)
                ' remove trailing "--"
                sTmp = sTmp.Replace(vbCrLf & "--", "")

                If String.IsNullOrEmpty(sTmp) Then
                    sTmp = ""
                End If
                noob.Value = sTmp
                If String.IsNullOrEmpty(noob.Value) Then noob.Value = ""
                If Not String.IsNullOrEmpty(noob.Name) Then
                    If noob.Name.Trim <> "" Then
                        colPairs.Add(noob)
                    End If
                End If

                If (gDebug And DEBUG_SERVER) = DEBUG_SERVER Then
                    fDEBUG_SERVER("GetFormData(1): Item # " & i.ToString & " Name=[" & noob.Name & "] Value(<50)=[" & If(noob.Value.Length < 50, noob.Value, noob.Value.Substring(0, 50)) & "]")
                End If

            Next
            state.lPairs = colPairs.Count
            state.tPair = colPairs.ToArray
        Else
            index = 1
            lLen = Len(sFormData)
            tmp = 0

            While True
                ' Get position of =" after current value of index
                index2 = InStr(index, sFormData, "=")
                If index2 < 1 Then Exit While

                Dim noob As New Pair

                ' Get variable name. String from index to index2
                noob.Name = HttpUtility.UrlDecode(Mid(sFormData, index, index2 - index), WebEncoding)
                If Not String.IsNullOrEmpty(noob.Name) Then
                    noob.Name = noob.Name.Replace(vbCr, "")
                    noob.Name = noob.Name.Replace(vbLf, "")
                End If

                ' Get end of variable value.
                endIndex = InStr(index2, sFormData, "&")
                If endIndex < 1 Then endIndex = Len(sFormData) + 1
                noob.Value = HttpUtility.UrlDecode(Mid(sFormData, index2 + 1, endIndex - index2 - 1), WebEncoding)
                If String.IsNullOrEmpty(noob.Value) Then noob.Value = ""

                ' error checking
                If Not String.IsNullOrEmpty(noob.Name.Trim) Then
                    colPairs.Add(noob)
                End If

                ' Get index of where next variable name starts
                index = endIndex + 1
                If index >= lLen Then Exit While

                tmp = tmp + 1
            End While
            state.lPairs = colPairs.Count
            state.tPair = colPairs.ToArray
        End If


    End Sub


#End Region


End Class
End Namespace
