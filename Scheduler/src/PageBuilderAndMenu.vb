' Builds HTML pages as strings and answers their AJAX post backs. Each clsPageBuilder registers
' itself in a shared table under its name so that findRegisteredPage can find it from a request
' path. Callers fill the head, script, style, body and footer buffers, and BuildPage then joins
' them in a fixed order with the jQuery includes and an optional refresh-timer script. The AJAX
' handler generators record callback names that the refresh script's ajaxGet calls on each tick.
' Server code queues div updates, page commands and property sets as key/value pairs, and each
' post back drains them into a JSON array for the browser.
Imports System.Text
Imports HomeSeerAPI
Imports System.Web
Imports System.Collections.Specialized


Public Module PageBuilderAndMenu
    ''' <summary>
    ''' Base class for generated pages, whose subclasses override GetPage and postBackProc. The
    ''' constructor registers the instance so it can be found by name, and Dispose removes it again.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class clsPageBuilder
        Implements IDisposable

        ''' <summary>
        ''' Shared by all instances and keyed by the exact name passed to registerPage.
        ''' findRegisteredPage compares its normalized name, case-insensitively, against both these
        ''' keys and each page's PageName.
        ''' </summary>
        Private Shared registeredPages As Hashtable = New Hashtable()

        Public PageName As String
        ''' <summary>
        ''' Serves only as a lock object around AddDefaultStyleSheets, so that work is serialized
        ''' across every instance, not just within one page.
        ''' </summary>
        Friend Shared style_sheet_lock As List(Of String) = New List(Of String)()
        ''' <summary>
        ''' Emitted right after the opening body tag, ahead of the body buffer. AddCommonHTML can
        ''' append to it by page name without holding the instance.
        ''' </summary>
        Public CommonHTML As New StringBuilder
        Public PageUserName As String = ""
        Public Browser As String = ""
        Public ContentType As String = "text/html"
        ''' <summary>
        ''' Raw head markup, written after the jQuery includes. AppendStyleSheets also writes its
        ''' link tags here.
        ''' </summary>
        Public headers As StringBuilder = New StringBuilder()

        Private body As StringBuilder = New StringBuilder()
        Private footer As StringBuilder = New StringBuilder()
        Public suppressDefaultFooter As Boolean = True

        Private script As StringBuilder = New StringBuilder()
        Private style As List(Of String) = New List(Of String)()
        Private style_sheets As List(Of String) = New List(Of String)()
        ''' <summary>
        ''' Collects one "ajaxGetN();" or "ajaxPostN();" line per generated handler. AddAjaxRefresh
        ''' pastes it as the body of the JavaScript ajaxGet, so handlers must be generated before
        ''' the page is built.
        ''' </summary>
        Private ajaxCallbackFunctions As String
        ''' <summary>
        ''' Set once in the constructor. An empty value makes AddDefaultStyleSheets skip the
        ''' configured extra style sheets.
        ''' </summary>
        Private basePath As String = ""
        Public [internal] As Boolean
        ''' <summary>
        ''' While this is True, AddJqIncludes emits every optional include whatever the individual
        ''' flags below say. Set it False to get only the flagged ones.
        ''' </summary>
        Public UsesJqAll As Boolean = True
        Public UsesjqDynSpinner As Boolean
        Public UsesjqBlockUI As Boolean
        Public UsesjqMultiSelect As Boolean
        Public UsesJqColorPicker As Boolean
        Public UsesjqCheckBox As Boolean
        Public UsesJqTimePicker As Boolean
        Public UsesJqDatePicker As Boolean
        Public UsesjqTimeSpanPicker As Boolean
        Public UsesjqFileUploader As Boolean
        Public UsesjqLocalFileSelector As Boolean
        Public UsesJqTabs As Boolean
        Public UsesjqScrollingRegion As Boolean
        Public UsesjqListBox As Boolean
        Public MenuClass As String = "HSMenu"
        Public LogoTableClass As String = "logotable"
        Public PageFooterFile As String = "tail.htm"
        ''' <summary>
        ''' When non-empty, the next post back returns it verbatim instead of the queued items and
        ''' clears it, so it is sent once. The queues are left untouched for the following post
        ''' back.
        ''' </summary>
        Public RawData As String = ""
#Region "Call Back"

        ''' <summary>
        ''' The page is looked up by a request-style name, so "/mypage" finds a page registered as
        ''' "MyPage". An unknown name is ignored without error.
        ''' </summary>
        Public Shared Sub AddCommonHTML(ByVal pageName As String, ByVal html As String)
            Dim page As clsPageBuilder = findRegisteredPage(pageName)
            If page IsNot Nothing Then
                page.CommonHTML.Append(html)
            End If
        End Sub


        ''' <summary>
        ''' These queues are filled by server code between post backs and drained by
        ''' processPostData. divToUpdate keys go out unchanged, both command queues get "PAGE_"
        ''' prefixed, and propertySet gets "PROP_".
        ''' </summary>
        Public divToUpdate As New clsKeyValueCollection
        Public pageCommands As New clsKeyValueCollection
        Public pageCommandsPre As New clsKeyValueCollection
        Public propertySet As New clsKeyValueCollection
        ''' <summary>
        ''' The default returns placeholder text; subclasses produce the real page.
        ''' </summary>
        Public Overridable Function GetPage(ByRef state As StateObject, queryString As String) As String
            Return "Need to override this function to generate a page!"
        End Function

        ''' <summary>
        ''' Queues a "CTime" div update holding the server's current time before draining. The reply
        ''' therefore carries at least that entry unless RawData is set, in which case CTime waits
        ''' for the next post back. The other overload adds no time entry.
        ''' </summary>
        Public Overridable Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
            divToUpdate.Add("CTime", DateTime.Now.ToString)
            Return processPostData()
        End Function

        ''' <summary>
        ''' Drains the queues without adding a time entry. Neither state nor Data is read here.
        ''' </summary>
        Public Overridable Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
            Return processPostData()
        End Function

        ''' <summary>
        ''' Snapshots and clears all four queues while holding their locks, so items queued during
        ''' serialization go into the next reply. It then emits key/value rows in this order:
        ''' pre-commands, divs, commands, properties.
        ''' </summary>
        Private Function processPostData() As String
            Dim p_Data_JSON As String = ""
            Dim i As Integer

            If Me.RawData <> "" Then
                p_Data_JSON = Me.RawData
                Me.RawData = ""
                Return p_Data_JSON
            End If

            ' Use scripting to create a JSON object to return.
            ' Note: The lost of items returned to the client need to be reduced.

            Dim JSONObject As New Script.Serialization.JavaScriptSerializer()
            ' Raises the serializer's length limit far above its default, so large div contents
            ' don't make Serialize throw; a throw would be caught and yield "".
            JSONObject.MaxJsonLength = 50000000

            Dim JSONList As New List(Of clsKeyValue)
            Dim JSONItem As clsKeyValue = Nothing

            Try

                'Build Collection
                Dim local_divToUpdate As ArrayList
                Dim local_pageCommandsPre As ArrayList
                Dim local_pageCommands As ArrayList
                Dim local_propertySet As ArrayList
                ' Locks are taken in this order: postDataLock, divToUpdate, pageCommandsPre,
                ' pageCommands, propertySet. Any code that holds more than one of them must use
                ' the same order so it cannot deadlock against a concurrent post back.
                SyncLock postDataLock
                    SyncLock Me.divToUpdate.col.SyncRoot
                        SyncLock Me.pageCommandsPre.col.SyncRoot
                            SyncLock Me.pageCommands.col.SyncRoot
                                SyncLock Me.propertySet.col.SyncRoot
                                    ' The copies reference the same clsKeyValue objects as the
                                    ' queues. The key prefixing below rewrites those objects in
                                    ' place, which is harmless here because the queues are cleared
                                    ' right after.
                                    local_divToUpdate = New ArrayList(Me.divToUpdate.col)
                                    local_pageCommandsPre = New ArrayList(Me.pageCommandsPre.col)
                                    local_pageCommands = New ArrayList(Me.pageCommands.col)
                                    local_propertySet = New ArrayList(Me.propertySet.col)

                                    'Clear Collections
                                    Me.divToUpdate.Clear()
                                    Me.pageCommandsPre.Clear()
                                    Me.pageCommands.Clear()
                                    Me.propertySet.Clear()
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock

                'Combine pageCommandsPre, divToUpdate, pageCommands, propertySet collections
                For Each command As clsKeyValue In local_pageCommandsPre
                    ' Entries whose key StringIsNullOrEmpty flags are skipped. A flagged value
                    ' becomes "", so every row serializes as two strings.
                    If (command IsNot Nothing) AndAlso (Not StringIsNullOrEmpty(command.Key)) Then
                        If (StringIsNullOrEmpty(command.Value)) Then command.Value = ""
                        ' For example, a pre-command "reload" goes out as "PAGE_reload" ahead of
                        ' all div updates.
                        command.Key = "PAGE_" & command.Key
                        JSONList.Add(command)
                    End If
                Next
                ' Div updates keep their key as given, which the client uses as the element id.
                For Each div As clsKeyValue In local_divToUpdate
                    If (div IsNot Nothing) AndAlso (Not StringIsNullOrEmpty(div.Key)) Then
                        If (StringIsNullOrEmpty(div.Value)) Then div.Value = ""
                        JSONList.Add(div)
                    End If
                Next
                For Each command As clsKeyValue In local_pageCommands
                    If (command IsNot Nothing) AndAlso (Not StringIsNullOrEmpty(command.Key)) Then
                        If (StringIsNullOrEmpty(command.Value)) Then command.Value = ""
                        ' Ordinary page commands come after the div updates, so the client handles
                        ' them once those updates are in the array.
                        command.Key = "PAGE_" & command.Key
                        JSONList.Add(command)
                    End If
                Next
                For Each prop As clsKeyValue In local_propertySet
                    If (prop IsNot Nothing) AndAlso (Not StringIsNullOrEmpty(prop.Key)) Then
                        If (StringIsNullOrEmpty(prop.Value)) Then prop.Value = ""
                        ' For example, a property "title" goes out as "PROP_title", last in the
                        ' array.
                        prop.Key = "PROP_" & prop.Key
                        JSONList.Add(prop)
                    End If
                Next

                'Return JSON
                If JSONList.Count > 0 Then
                    ' Each row holds the key in column 0 and the value in column 1. For example, a
                    ' div ("CTime","10:05") plus a command ("refresh","") give the rows
                    ' ("CTime","10:05") and ("PAGE_refresh",""). With no items the method returns
                    ' "" rather than an empty JSON array.
                    Dim clientParmArry(JSONList.Count - 1, 1) As String

                    i = 0
                    For Each JSONItem In JSONList
                        clientParmArry(i, 0) = JSONItem.Key
                        clientParmArry(i, 1) = JSONItem.Value
                        i += 1
                    Next
                    p_Data_JSON = JSONObject.Serialize(clientParmArry)
                End If

                Return p_Data_JSON

            Catch ex As Exception
                'Log Error
                Console.WriteLine("Error in processPostData: " & ex.Message & "->" & ex.StackTrace.ToString)
                'Return empty string
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' One queued item. Its fields are public so processPostData can rewrite the key in place.
        ''' </summary>
        Public Class clsKeyValue
            Public Key As String = ""
            Public Value As String = ""
        End Class

        ''' <summary>
        ''' col is a synchronized wrapper around mvarcol. Add and Clear also lock its SyncRoot, and
        ''' that lock is what lets processPostData copy and clear the list as one step.
        ''' </summary>
        Public Class clsKeyValueCollection
            Private mvarcol As ArrayList = New ArrayList()
            Public col As ArrayList

            Public Sub New()
                col = ArrayList.Synchronized(mvarcol)
            End Sub

            Public Sub Clear()
                SyncLock col.SyncRoot
                    col.Clear()
                End SyncLock
            End Sub

            Public Sub Add(ByVal Key As String, ByVal Value As String)
                ' A null or whitespace-only key is ignored without error. The key is stored
                ' untrimmed, and duplicates are kept in insertion order.
                If (Key Is Nothing) Then Exit Sub
                If (Value Is Nothing) Then Value = ""

                If (Not String.IsNullOrEmpty(Key.Trim)) Then
                    Dim div_object As New clsKeyValue
                    div_object.Key = Key
                    div_object.Value = Value
                    SyncLock col.SyncRoot
                        col.Add(div_object)
                    End SyncLock
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Normalizes a request path into a page name, then scans the registry. For example,
        ''' "/My%20Page?instance=2" parses the query, keeps "/My%20Page", decodes it to "/My Page",
        ''' drops the slash, appends ":2" and lowercases, giving "my page:2".
        ''' </summary>
        Public Shared Function findRegisteredPage(ByVal pageName As String) As clsPageBuilder
            Dim nvcParams As NameValueCollection = Nothing

            ' This also covers Nothing, because VB's = treats Nothing as "".
            If (pageName = "") Then
                Return Nothing
            End If
            If pageName.Contains("?") Then
                Dim qString As String = pageName.Substring(pageName.IndexOf("?") + 1)
                Dim cPage As String = pageName.Substring(1, pageName.IndexOf("?") - 1)
                nvcParams = HttpUtility.ParseQueryString(qString)
            Else
                Dim cPage As String = pageName.Substring(1)
            End If
            If pageName.Contains("?") Then pageName = pageName.Substring(0, pageName.IndexOf("?"))
            pageName = HttpUtility.UrlDecode(pageName)
            If pageName.StartsWith("/") Or pageName.StartsWith("\") Then pageName = pageName.Substring(1)
            If nvcParams IsNot Nothing Then
                ' An instance parameter turns the name into "<page>:<instance>", so each instance
                ' of a page registered under that form is matched separately.
                If nvcParams.Item("instance") IsNot Nothing Then pageName &= ":" & nvcParams.Item("instance")
            End If
            pageName = pageName.Trim.ToLower
            ' Only the first path segment counts, so "config/tab2" looks up "config".
            If pageName.Contains("/") Then pageName = pageName.Substring(0, pageName.IndexOf("/"))
            ' A page matches when either its trimmed, lowercased PageName or its registry key
            ' equals the name. Hashtable order is unspecified, so when two pages match, which one
            ' is returned is not fixed.
            For Each entry As String In registeredPages.Keys()
                If (entry IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(entry.Trim())) Then
                    Dim oPge As clsPageBuilder = CType(registeredPages(entry), clsPageBuilder)
                    If oPge.PageName.Trim.ToLower = pageName Then
                        Return oPge
                    End If
                    If entry.Trim.ToLower = pageName Then
                        Return oPge
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Removal uses the exact key. A missing key is a no-op, and any exception is swallowed.
        ''' </summary>
        Public Shared Sub UnRegisterPage(pageName As String)
            Try
                registeredPages.Remove(pageName)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Replaces any page already stored under the same exact key, which the default Hashtable
        ''' comparer matches case-sensitively, so the newest instance wins. Failures of Add are
        ''' swallowed.
        ''' </summary>
        Public Shared Sub registerPage(ByVal pageName As String, ByVal page As clsPageBuilder)
            If (registeredPages.ContainsKey(pageName)) Then
                registeredPages.Remove(pageName)
            End If

            Try
                registeredPages.Add(pageName, page)
            Catch ex As Exception
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Body markup is emitted after CommonHTML inside the body element, which BuildPageTail
        ''' closes.
        ''' </summary>
        Public Sub AddBody(ByVal body_text As String)
            body.Append(body_text)
        End Sub

#Region "HTML Helper Functions"

        ''' <summary>
        ''' These helpers build tags by plain concatenation and insert id and attribute verbatim.
        ''' attribute must therefore be ready-made text such as "class='x'", and each result ends
        ''' with CRLF.
        ''' </summary>
        Public Shared Function DivStart(ByVal id As String, ByVal [attribute] As String) As String
            Return "<div id='" & id & "' " & [attribute] & ">" & vbCrLf
        End Function

        Public Shared Function DivEnd() As String
            Return "</div>" & vbCrLf
        End Function

        Public Shared Function SpanStart(ByVal id As String, ByVal [attribute] As String) As String
            Return "<span id='" & id & "' " & [attribute] & ">" & vbCrLf
        End Function

        Public Shared Function SpanEnd() As String
            Return "</span>" & vbCrLf
        End Function

        ''' <summary>
        ''' Raises error number 1 when id or name contains a space. The style and method attributes
        ''' are left out when they are empty.
        ''' </summary>
        Public Shared Function FormStart(ByVal id As String, ByVal name As String, ByVal method As String, Optional ByVal style As String = "") As String
            Dim SB As New StringBuilder

            'Check for spaces in name and id
            If id.Contains(" ") Or name.Contains(" ") Then
                Err.Raise("1", , "Form tag created with a space in the name or id, name: " & name & " ID: " & id)
            End If

            SB.Append("<form id='" & id & "' name='" & name & "' ")
            If style <> "" Then
                SB.Append(" style='" & style & "' ")
            End If
            If method <> "" Then
                SB.Append(" method='" & method & "'")
            End If
            SB.Append(">" & vbCrLf)

            Return SB.ToString
        End Function

        Public Shared Function FormEnd() As String
            Return "</form>" & vbCrLf
        End Function

        ''' <summary>
        ''' Wraps the input in its own div, and places defaultText into the value attribute as
        ''' given.
        ''' </summary>
        Public Shared Function TextBox(ByVal id As String, ByVal name As String, ByVal inputType As String, ByVal defaultText As String, ByVal size As Integer) As String
            Return "<div><input size='" & size.ToString & "' type='" & inputType & "' name='" & name & "' id='" & id & "' value='" & defaultText & "'/></div>" & vbCrLf
        End Function

        ''' <summary>
        ''' Returns a minimal page whose only effect is to load jQuery and navigate to url once the
        ''' document is ready.
        ''' </summary>
        Public Shared Function RedirectPage(ByVal url As String) As String
            Dim sb As StringBuilder = New StringBuilder

            sb.Append("<html><head>")
            sb.Append("<script type=""text/javascript"" src=""/js/jquery-1.9.1.js""></script>" & vbCrLf)

            sb.Append("<script>" & vbCrLf)
            sb.Append("$(document).ready(function() {" & vbCrLf)
            sb.Append("location.assign('" & url & "');" & vbCrLf)
            sb.Append("});" & vbCrLf)
            sb.Append("</script>" & vbCrLf)
            sb.Append("</head></html>")
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Returns a page with a logo bar and a text box that counts down before navigating. With
        ''' count 3, the box starts at 4 and the immediate first call shows 3. It then shows 2 and 1
        ''' at one-second steps, and the next call, about three seconds after load, sets
        ''' window.location.
        ''' </summary>
        Public Shared Function RedirectWithCountdown(ByVal url As String, ByVal count As Integer, ByVal content As String) As String
            Dim sbh As StringBuilder = New StringBuilder

            sbh.Append("<head>" & vbCrLf)
            sbh.Append("<link type='text/css' href='/css/hs.css' rel='stylesheet'>" & vbCrLf)

            sbh.Append("<table cellspacing='0' width='1000px'><tr><td class='logobar'></td>" & vbCrLf)
            sbh.Append("<td class='logobar' align='right'><a href='' target='_blank'><img src='/images//logo.png' border='0'></a></td>" & vbCrLf)
            sbh.Append("</tr></table>")

            sbh.Append("<form name='redirect'>" & vbCrLf)
            sbh.Append("<div  style='text-align:center; display: inline-block; width:1000px'>" & vbCrLf)
            sbh.Append("<font face='Arial'><b>The system is restarting, you will be re-directed in<br><br>" & vbCrLf)
            sbh.Append("<input type='text' size='3' name='redirect2'>" & vbCrLf)
            sbh.Append("</form>" & vbCrLf)
            sbh.Append("seconds</b></font>" & vbCrLf)
            sbh.Append("</div>" & vbCrLf)
            sbh.Append("<script>" & vbCrLf)
            sbh.Append("<!--" & vbCrLf)
            sbh.Append("var targetURL = '" & url & "'" & vbCrLf)
            sbh.Append("var countdownfrom = " & count.ToString & vbCrLf)
            sbh.Append("var currentsecond = document.redirect.redirect2.value = countdownfrom + 1" & vbCrLf)
            sbh.Append("function counterdirect(){" & vbCrLf)
            sbh.Append("if (currentsecond!=1){" & vbCrLf)
            sbh.Append("currentsecond -= 1" & vbCrLf)
            sbh.Append("document.redirect.redirect2.value = currentsecond" & vbCrLf)
            sbh.Append("}" & vbCrLf)
            sbh.Append("else {")
            sbh.Append("window.location = targetURL" & vbCrLf)
            sbh.Append("Return" & vbCrLf)
            sbh.Append("}" & vbCrLf)
            sbh.Append("setTimeout('counterdirect()', 1000)" & vbCrLf)
            sbh.Append("}" & vbCrLf)
            sbh.Append("counterdirect()" & vbCrLf)
            sbh.Append("//-->" & vbCrLf)
            sbh.Append("</script>" & vbCrLf)

            sbh.Append("<div  style='text-align:center; display: inline-block; width:1000px'>" & vbCrLf)
            ' Caller-supplied markup is placed below the countdown, inside its own fixed-width
            ' centered div.
            sbh.Append(content)
            sbh.Append("</div>")
            Return sbh.ToString
        End Function

#End Region

        ''' <summary>
        ''' A page named "temp" is never registered, so such throwaway instances are invisible to
        ''' findRegisteredPage and don't displace a real page of that name.
        ''' </summary>
        Sub New(ByVal pagename As String)
            ' The folder itself without its closing separator: "C:\HS\" yields "C:\HS" (mono-service
            ' gives a BaseDirectory without it).
            Me.basePath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)

            Me.PageName = pagename
            If pagename <> "temp" Then registerPage(pagename, Me)
        End Sub

        ''' <summary>
        ''' Clears the per-build buffers so the same instance can be rebuilt for each request.
        ''' RefreshIntervalMilliSeconds, the Uses flags, cbnum and the post-back queues are kept.
        ''' PageUserName should be set before calling this so the per-user sheet is picked up.
        ''' </summary>
        Public Sub reset()
            Try
                Me.body.Length = 0
                Me.headers.Length = 0
                Me.footer.Length = 0
                Me.CommonHTML.Length = 0
                Me.style = New List(Of String)
                Me.style_sheets = New List(Of String)
                Me.TimerStartsDisabled = False
            Catch ex As Exception
                WriteMon("Error", "In PageBuilder-Reset(Style Clear): " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            Try
                ' Because the callback list is emptied, handlers must be generated again after
                ' each reset, or the refresh script's ajaxGet calls nothing.
                Me.ajaxCallbackFunctions = ""
                Me.suppressDefaultFooter = True
                Me.script.Length = 0
            Catch ex As Exception
                WriteMon("Error", "In PageBuilder-Reset (DefaultMenu): " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

            Try
                ' Runs last so the default sheets are the first entries of the freshly emptied
                ' list.
                Me.AddDefaultStyleSheets()
            Catch ex As Exception
                WriteMon("Error", "In PageBuilder-Reset (AddDefaultStyleSheets): " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End Sub

        Public Sub AddHeader(ByVal header_text As String)
            headers.Append(header_text)
        End Sub

        Public Sub AddFooter(ByVal html As String)
            footer.Append(html)
        End Sub

        Public Sub AddScript(ByVal p_script As String)
            script.Append(p_script)
        End Sub

        Public Sub AddStyleCSS(ByVal style_text As String)
            If style Is Nothing Then style = New List(Of String)
            style.Add(style_text)
        End Sub

        Public Sub AddStyleSheet(ByVal style_sheet As String)
            If style_sheets Is Nothing Then style_sheets = New List(Of String)
            style_sheets.Add(style_sheet)
        End Sub

        ''' <summary>
        ''' Adds the per-user sheet and then the configured extra sheets. Existence is checked on
        ''' disk under basePath\html\css, while the entries added are URL paths under /css/.
        ''' </summary>
        Private Sub AddDefaultStyleSheets()
            Dim ExtraCSSFiles As String = ""
            ' Exit Sub inside this block still releases the lock, because SyncLock releases it on
            ' any exit.
            SyncLock style_sheet_lock
                Try
                    If style_sheets Is Nothing Then style_sheets = New List(Of String)
                    If PageUserName IsNot Nothing Then
                        If Not String.IsNullOrEmpty(PageUserName.Trim) Then
                            'If the users name is 'joe' then look for a css file by the name of 'joe.css' if this file exists it will be added as a style sheet
                            If IO.File.Exists(FixPath(Me.basePath & "\html\css\" & PageUserName.Trim & ".css")) Then
                                style_sheets.Add("/css/" & PageUserName.Trim & ".css")
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try

                Try
                    If Me.basePath = "" Then Exit Sub
                    ' The setting value is treated as a comma-separated list of file names. For
                    ' example, "dark.css, big.css" adds "/css/dark.css" and "/css/big.css", each
                    ' only if its file exists.
                    ExtraCSSFiles = GetSettingWithFile("", "WebServer", "AddStyle", "", "")
                    If (ExtraCSSFiles Is Nothing) Then Exit Sub
                    If String.IsNullOrEmpty(ExtraCSSFiles.Trim) Then Exit Sub
                    Dim CSSList() As String = Split(ExtraCSSFiles, ",")
                    If (CSSList Is Nothing) Then Exit Sub
                    If (CSSList.Length = 0) Then Exit Sub
                    For i As Integer = 0 To CSSList.Length - 1
                        If (CSSList(i) IsNot Nothing) Then
                            If Not String.IsNullOrEmpty(CSSList(i).Trim) Then
                                If IO.File.Exists(FixPath(Me.basePath & "\html\css\" & CSSList(i).Trim)) Then
                                    style_sheets.Add("/css/" & CSSList(i).Trim)
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' At zero, the default, or below, BuildPagePartial leaves out the refresh script entirely.
        ''' Otherwise the value is the setInterval period in milliseconds.
        ''' </summary>
        Public Property RefreshIntervalMilliSeconds() As Integer
            Get
                Return _RefreshIntervalMilliSeconds
            End Get
            Set(ByVal value As Integer)
                _RefreshIntervalMilliSeconds = value
            End Set
        End Property
        Private _RefreshIntervalMilliSeconds As Integer = 0

        ''' <summary>
        ''' When True, the refresh script defines the timer functions but doesn't start the interval
        ''' on load, so client code must call startTimer or startTimerRunOnce. reset sets it back to
        ''' False.
        ''' </summary>
        Public Property TimerStartsDisabled() As Boolean
            Get
                Return _TimerStartsDisabled
            End Get
            Set(ByVal value As Boolean)
                _TimerStartsDisabled = value
            End Set
        End Property
        Private _TimerStartsDisabled As Boolean = False

        ''' <summary>
        ''' Emits ajaxGet, which calls every generated handler in turn, along with the timer
        ''' controls. In run-once mode the next tick clears the interval before calling the
        ''' handlers, so they run exactly once. This also advances cbnum.
        ''' </summary>
        Private Function AddAjaxRefresh() As String
            Dim sb As StringBuilder = New StringBuilder

            sb.Append("<script>" & vbCrLf)
            sb.Append("var refreshId;" & vbCrLf)
            sb.Append("var refreshTime;" & vbCrLf)
            sb.Append("var runOnce=false;" & vbCrLf)
            sb.Append("$(window).load(function() {" & vbCrLf)
            sb.Append("refreshTime=" & RefreshIntervalMilliSeconds.ToString & ";" & vbCrLf)
            'Check to see if the timer should be enabled or disabled on page load.
            If Not (Me.TimerStartsDisabled) Then
                sb.Append("refreshId = setInterval(ajaxGet," & RefreshIntervalMilliSeconds.ToString & ");" & vbCrLf)
            End If
            ' Turns off jQuery's AJAX caching so repeated polls of the same URL reach the server.
            sb.Append("$.ajaxSetup({ cache: false });" & vbCrLf)
            sb.Append("});" & vbCrLf)
            sb.Append("function ajaxGet() {" & vbCrLf)
            sb.Append(" if(runOnce) {" & vbCrLf)
            sb.Append("  runOnce=false;" & vbCrLf)
            sb.Append("  stopTimer();" & vbCrLf)
            sb.Append(" }" & vbCrLf)
            sb.Append(ajaxCallbackFunctions)
            sb.Append("}" & vbCrLf)
            sb.Append("function stopTimer() {" & vbCrLf)
            sb.Append(" window.clearInterval(refreshId);" & vbCrLf)
            sb.Append("}" & vbCrLf)
            sb.Append("function startTimer() {" & vbCrLf)
            sb.Append(" window.clearInterval(refreshId);" & vbCrLf)
            sb.Append(" refreshId=window.setInterval(ajaxGet,refreshTime);;" & vbCrLf)
            sb.Append("}" & vbCrLf)
            sb.Append("function startTimerRunOnce() {" & vbCrLf)
            sb.Append(" runOnce=true;" & vbCrLf)
            sb.Append(" window.clearInterval(refreshId);" & vbCrLf)
            sb.Append(" refreshId=window.setInterval(ajaxGet,refreshTime);;" & vbCrLf)
            sb.Append("}" & vbCrLf)
            sb.Append("</script>" & vbCrLf)
            cbnum += 1
            Return sb.ToString
        End Function

        Dim cbnum As Integer = 0
        ''' <summary>
        ''' Returns a script defining ajaxPostN and adds its call to the refresh list. The caller
        ''' must still place the returned script in the page. For example, with cbnum 0 it defines
        ''' ajaxPost0 and records "ajaxPost0();".
        ''' </summary>
        Public Function AddAjaxHandlerPost(ByVal postData As String, page As String) As String
            Dim sb As StringBuilder = New StringBuilder
            sb.Append("<script>" & vbCrLf)
            ' cbnum is advanced at the end, so each call gets its own function name.
            sb.Append("function ajaxPost" & cbnum.ToString & "() {" & vbCrLf)
            Me.ajaxCallbackFunctions &= "ajaxPost" & cbnum.ToString & "();" & vbCrLf
            ' A "$" marks postData as a JavaScript expression evaluated in the browser, such as
            ' "$('#f').serialize()", and it is passed unquoted. Otherwise postData is wrapped in
            ' single quotes as a literal.
            If postData.Contains("$") Then
                sb.Append(" commonAjaxPost(" & postData & ",'" & page & "');" & vbCrLf)
            Else
                sb.Append(" commonAjaxPost('" & postData & "','" & page & "');" & vbCrLf)
            End If
            sb.Append("}" & vbCrLf)
            sb.Append("</script>" & vbCrLf)
            cbnum += 1
            Return sb.ToString
        End Function

#Region "Ajax Timer"
        ''' <summary>
        ''' Generates a GET handler for get_url. With a div id, getFinishedN trims the response and
        ''' sets that element's text, so any HTML in it shows as literal text. Without one, the
        ''' response is discarded. Both functions share the cbnum suffix, e.g. ajaxGet2 and
        ''' getFinished2.
        ''' </summary>
        Public Function AddAjaxHandler(ByVal get_url As String, ByVal div_tag_to_update As String) As String
            Dim sb As StringBuilder = New StringBuilder
            sb.Append("<script>" & vbCrLf)
            sb.Append("function ajaxGet" & cbnum.ToString & "() {" & vbCrLf)
            Me.ajaxCallbackFunctions &= "ajaxGet" & cbnum.ToString & "();" & vbCrLf
            sb.Append(" $.ajax({" & vbCrLf)
            sb.Append("  type: ""GET""," & vbCrLf)
            ' The trailing comma after url appears only in this branch, because only here does a
            ' success member follow, which keeps the object literal valid.
            If div_tag_to_update <> "" Then
                sb.Append("  url: """ & get_url & """," & vbCrLf)
                sb.Append("  success: getFinished" & cbnum.ToString & vbCrLf)
            Else
                sb.Append("  url: """ & get_url & """" & vbCrLf)
            End If
            sb.Append(" });" & vbCrLf)
            sb.Append("}" & vbCrLf)
            If div_tag_to_update <> "" Then
                sb.Append("function getFinished" & cbnum.ToString & "( response ) {" & vbCrLf)
                sb.Append("response = $.trim( response );" & vbCrLf)
                sb.Append("$(""#" & div_tag_to_update & """).text(response);" & vbCrLf)
                sb.Append("}" & vbCrLf)
            End If
            sb.Append("</script>" & vbCrLf)
            cbnum += 1
            Return sb.ToString
        End Function
#End Region

#Region "Menu Related Functions"

        Public Function AddMenuBar() As String 'this function is no longer used and is just here in case any plugin references it.
            Return ""
        End Function

        Private Function GenerateMenu() As String
            SyncLock generate_menu_lock 'provide synchonization for generation of menu into a page
            End SyncLock
            Return Nothing
        End Function

        Private generate_menu_lock As New Object
#End Region

        ''' <summary>
        ''' Returns the common header for p_title, followed by a Home button that links to
        ''' /devices.html inside a BackButton div.
        ''' </summary>
        Public Function AddTitleBar(ByVal p_title As String, ByVal p_userName As String, ByVal ExcludeMenuBar As Boolean) As String       'this function mimics the HS3 addtitlebar  but does not do dropdown menus to save time and bandwidth. must call this function if you create a page that is not v3 compliant.  
            Dim s As String
            s = Web_UI_Util.JustHS3Header(p_title) & "<div class='BackButton'>"
            Dim btn As clsJQuery.jqButton
            btn = New clsJQuery.jqButton("back", "Home", "none", False)
            btn.url = "/devices.html"
            s &= btn.Build
            Return s & "</div>"
        End Function

        ''' <summary>
        ''' When HeadContentOnly is True it returns "" at once. Otherwise it builds the same header
        ''' and Home button, wrapping any ExtraMetaData in its own head element ahead of them.
        ''' </summary>
        Public Function AddTitleBar(p_title As String, p_userName As String, ExcludeMenuBar As Boolean, ExtraMetaData As String, NoHeader As Boolean, HeadContentOnly As Boolean, BodyContentOnly As Boolean, BodyOnLoadOnly As Boolean) As String      'this function mimics the HS3 addtitlebar  but does not do dropdown menus to save time and bandwidth. must call this function if you create a page that is not v3 compliant.  
            Dim sb As New StringBuilder
            Dim sTemp As String


            If HeadContentOnly = True Then               'if we are returning head content only, then return nothing.  Titlebar head content was returned with the first page call.
                Return ""
            End If

            If ExtraMetaData <> "" Then
                sb.Append("<head>" & vbCrLf)
                sb.Append(ExtraMetaData)
                sb.Append("</head>" & vbCrLf)
            End If

            sb.Append(Web_UI_Util.JustHS3Header(p_title))
            sb.Append("<div class='BackButton'>")
            Dim btn As clsJQuery.jqButton
            btn = New clsJQuery.jqButton("back", "Home", "none", False)
            btn.url = "/devices.html"
            sb.Append(btn.Build)
            sb.Append("</div>")
            sTemp = sb.ToString
            Return sTemp
        End Function
#Region "Page Builder Functions"

        ''' <summary>
        ''' CSS links come first, then jQuery and jQuery UI before the plugin scripts that need
        ''' them. The menu, theme, hs.css and Custom.css sheets and the core, UI, menu, tools,
        ''' hoverIntent and timers scripts are always emitted. Every other include depends on its
        ''' flag or on UsesJqAll.
        ''' </summary>
        Public Function AddJqIncludes() As String
            Dim sb As New StringBuilder

            If UsesjqListBox Or UsesJqAll Then
                sb.Append("<link rel=""stylesheet"" href=""/css/js-listbox-style.css"" type=""text/css"" />" & vbCrLf)
            End If
            If UsesJqTimePicker Or UsesJqAll Then
                sb.Append("<link rel=""stylesheet"" href=""/css/jquery.ui.timepicker.css"" type=""text/css"" />" & vbCrLf)
            End If
            If UsesjqLocalFileSelector Or UsesJqAll Then
                sb.Append("<link href=""/css/jqueryFileTree.css"" rel=""stylesheet"" type=""text/css"" media=""screen"" />" & vbCrLf)
            End If
            If UsesJqColorPicker Or UsesJqAll Then
                sb.Append("<link href=""/css/jPicker-1.1.6.css"" rel=""stylesheet"" type=""text/css"" media=""screen"" />" & vbCrLf)
            End If
            If UsesjqMultiSelect Or UsesJqAll Then
                sb.Append("<link rel=""stylesheet"" href=""/css/jquery-multiselect.css"" type=""text/css"" />" & vbCrLf)
            End If
            If UsesjqFileUploader Or UsesJqAll Then
                sb.Append("<link href=""/css/fileuploader.css"" rel=""stylesheet"" type=""text/css"" media=""screen"" />" & vbCrLf)
            End If
            If UsesJqTabs Or UsesJqAll Then
                sb.Append("<link rel=""stylesheet"" href=""/css/tabs.css"" type=""text/css"" />" & vbCrLf)
                sb.Append("<link rel=""stylesheet"" href=""/css/tabs-panes.css"" type=""text/css"" />" & vbCrLf)
            End If
            sb.Append("<link rel=""stylesheet"" type=""text/css"" href=""/css/menu_black.css"" media=""screen"" />" & vbCrLf)
            sb.Append("<link type=""text/css"" href=""/css/ui-lightness/jquery-ui-1.10.3.custom.min.css"" rel=""stylesheet"" />" & vbCrLf)
            sb.Append("<link type=""text/css"" href=""/css/hs.css"" rel=""stylesheet"" />" & vbCrLf)
            sb.Append("<link type=""text/css"" href=""/css/Custom.css"" rel=""stylesheet"" />" & vbCrLf)
            sb.Append("<script type=""text/javascript"" src=""/js/jquery-1.9.1.min.js""></script>" & vbCrLf)
            sb.Append("<script type=""text/javascript"" src=""/js/jquery-ui-1.10.3.custom.min.js""></script>" & vbCrLf)
            sb.Append("<script type=""text/javascript"" src=""/js/mbMenu.js""></script>" & vbCrLf)
            sb.Append("<script type=""text/javascript"" src=""/js/jquery.tools.min.js""></script>" & vbCrLf)
            If UsesJqTimePicker Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/jquery.ui.timepicker.js""></script>" & vbCrLf)
            End If
            If UsesJqDatePicker Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/jquery.ui.datepicker.js""></script>" & vbCrLf)
            End If
            sb.Append("<script type=""text/javascript"" src=""/js/jquery.hoverIntent.js""></script>" & vbCrLf)
            If UsesjqTimeSpanPicker Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/jquery.numberpicker.js""></script>" & vbCrLf)
            End If
            If UsesjqLocalFileSelector Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/jqueryFileTree.js""></script>" & vbCrLf)
            End If
            If UsesJqColorPicker Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/jpicker-1.1.6.min.js""></script>" & vbCrLf)
            End If
            sb.Append("<script type=""text/javascript"" src=""/js/jQuery.timers.js""></script>" & vbCrLf)
            If UsesjqBlockUI Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/jquery.blockUI.js""></script>" & vbCrLf)
            End If
            If UsesjqMultiSelect Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/jquery-multiselect.js""></script>" & vbCrLf)
            End If
            If UsesjqFileUploader Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/fileuploader.js""></script>" & vbCrLf)
            End If
            If UsesjqCheckBox Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/jquery.checkbox.js""></script>" & vbCrLf)
            End If
            If UsesjqDynSpinner Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/spin.min.js""></script>" & vbCrLf)
            End If
            If UsesjqScrollingRegion Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/mousewheel.js""></script>" & vbCrLf)
            End If
            If UsesjqListBox Or UsesJqAll Then
                sb.Append("<script type=""text/javascript"" src=""/js/js-inherit.js""></script>" & vbCrLf)
                sb.Append("<script type=""text/javascript"" src=""/js/js-listbox.js""></script>" & vbCrLf)
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes its link tags into headers and always returns "". It must run before
        ''' BuildPagePartial reads headers, or those links would be missing from the page. Empty
        ''' entries are skipped.
        ''' </summary>
        Private Function AppendStyleSheets() As String
            Dim sb As StringBuilder = New StringBuilder
            If style_sheets IsNot Nothing Then
                If style_sheets.Count > 0 Then
                    For Each style_sheet As String In style_sheets
                        If Not String.IsNullOrEmpty(style_sheet) Then
                            AddHeader("<link rel=""stylesheet"" type=""text/css"" href=""" & style_sheet.Trim & """/>" & vbCrLf)
                        End If
                    Next
                End If
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' All inline CSS is emitted in one style element, and nothing at all when the list is
        ''' empty.
        ''' </summary>
        Private Function AppendStyles() As String
            Dim sb As StringBuilder = New StringBuilder
            If style IsNot Nothing Then
                If style.Count > 0 Then
                    sb.Append("<style type=""text/css"">" & vbCrLf)
                    For Each style_text As String In style
                        If Not String.IsNullOrEmpty(style_text) Then sb.Append(style_text & vbCrLf)
                    Next
                    sb.Append("</style>" & vbCrLf)
                End If
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Head order is: charset meta, jQuery includes, headers (with the style sheet links),
        ''' common JavaScript, the refresh script when enabled, the script buffer, then inline
        ''' styles. It then opens body with CommonHTML and the body buffer, and leaves body and html
        ''' open for BuildPageTail.
        ''' </summary>
        Public Function BuildPagePartial() As String
            Dim sb As New StringBuilder
            Dim s As String

            s = body.ToString

            sb.Append("<!DOCTYPE html>" & vbCrLf)
            sb.Append("<html>" & vbCrLf)
            sb.Append("<head>" & vbCrLf)
            sb.Append("<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"" />" & vbCrLf)
            sb.Append(AppendStyleSheets())
            sb.Append(vbCrLf)
            sb.Append(AddJqIncludes())
            sb.Append(vbCrLf)
            sb.Append(headers.ToString())
            sb.Append(vbCrLf)
            sb.Append(clsJQuery.AddCommonJavaScript())
            sb.Append(vbCrLf)
            ' The refresh script is built at this point, so it contains only the handlers
            ' generated before the build.
            If Me.RefreshIntervalMilliSeconds > 0 Then
                sb.Append(AddAjaxRefresh())
                sb.Append(vbCrLf)
            End If
            sb.Append(script.ToString)
            sb.Append(AppendStyles())
            sb.Append(vbCrLf)
            sb.Append("</head>" & vbCrLf)
            sb.Append("<body>" & vbCrLf)
            sb.Append(CommonHTML)
            sb.Append(body.ToString & vbCrLf)

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Every buffer and the callback list are read here, so all Add and handler calls must come
        ''' before it.
        ''' </summary>
        Public Function BuildPage() As String
            Dim sb As New StringBuilder


            sb.Append( _
                Me.BuildPagePartial() & _
                    Me.BuildPageTail() _
                )

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Footer markup is placed just before the closing body tag.
        ''' </summary>
        Public Function BuildPageTail() As String
            Dim sb As New StringBuilder
            sb.Append(footer)
            sb.Append("</body>" & vbCrLf)
            sb.Append("</html>" & vbCrLf)
            Return sb.ToString
        End Function




#End Region
        Dim mvarPageMenu As New ArrayList
        ''' <summary>
        ''' A synchronized wrapper over mvarPageMenu, so individual list calls from different
        ''' threads are serialized.
        ''' </summary>
        Public PageMenu As ArrayList = ArrayList.Synchronized(mvarPageMenu)
        Private disposed As Boolean = False

        ''' <summary>
        ''' Unregisters the page under its PageName, so it can no longer be found. PageName must
        ''' still equal the registration key for the removal to take effect.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposed Then
                If (disposing) Then
                    ' Unregistering happens only on an explicit Dispose call, not on the finalizer
                    ' path.
                    UnRegisterPage(Me.PageName)
                End If


            End If
            Me.disposed = True
        End Sub

        ''' <summary>
        ''' This lock belongs to each instance, not the class, so it serializes concurrent post
        ''' backs of the same page only.
        ''' </summary>
        Dim postDataLock As Object = New Object()


    End Class

End Module
