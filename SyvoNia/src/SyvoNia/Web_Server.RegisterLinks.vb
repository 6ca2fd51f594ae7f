' Keeps the web server's registry of plug-in page links, help links and config links, and also
' sends UPnP announcements, checks that the local HTTP server answers, and stops the server
' threads. Registration methods store WebPageDesc objects in shared collections: gRegLinks (a
' list), gRegConfLinks (keyed, and enumerated as DictionaryEntry), gHelpLinks (keyed and
' indexable) and gRegDeviceIncLinks. RegisterLinkEx, UnRegisterLinks and UnRegisterLink then call
' SetPlugLinks, which rebuilds the menu HTML in Web_UI_Util.PlugLinks from gRegLinks. Most
' unregister paths match on plug-in name and instance without regard to case, and accept "*" as an
' instance wildcard. The StateObject helpers only read or set fields on the request state.
#Region "Imports"
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports HomeSeer.PluginSdk.Features.Responses
Imports HomeSeerAPI
Imports Scheduler
#End Region

Namespace SyvoNia

    Partial Friend Class Web_Server
        ''' <summary>
        ''' Sends three SSDP NOTIFY "alive" datagrams through udc to m_RemoteEP. They advertise the
        ''' uuid, the device type and the root device, and each is followed by a random pause. All
        ''' three share the LOCATION, cache age and USN uuid.
        ''' </summary>
        Private Sub HandleUPNPProbe()
            Dim Buffer(1024) As Byte
            Try
                Dim data() As Byte
                Dim s As String = ""
                ' Both NT and USN are built from OurMacAddr, so without it no announcement is sent
                ' at all.
                If OurMacAddr Is Nothing Then
                    Exit Sub
                End If

                s = "NOTIFY * HTTP/1.1" & vbCrLf
                s &= "HOST:239.255.255.250:1900" & vbCrLf
                s &= "CACHE-CONTROL: max-age=1800" & vbCrLf
                s &= "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf
                s &= "LOCATION:" & "http://" & gHostIP & ":" & DESC_PORT.ToString & "/desc.xml" & vbCrLf
                s &= "NT:uuid:" & OurMacAddr.ToLower & vbCrLf
                s &= "NTS:ssdp:alive" & vbCrLf
                s &= "SERVER:HomeSeer/1.0 UPnP/1.0 Basic/1.0" & vbCrLf
                s &= "USN:uuid:" & OurMacAddr.ToLower & vbCrLf
                s &= vbCrLf

                ' The same WebEncoding names the charset in the header and encodes the bytes, so
                ' the declared charset and the payload agree.
                data = WebEncoding.GetBytes(s)
                udc.Send(data, data.Length, m_RemoteEP)
                ' Random.Next excludes its upper bound, so the pause is 50 to 799 ms. This spaces
                ' out the datagrams.
                Thread.Sleep(rnd.Next(50, 800))

                s = "NOTIFY * HTTP/1.1" & vbCrLf
                s &= "HOST:239.255.255.250:1900" & vbCrLf
                s &= "CACHE-CONTROL: max-age=1800" & vbCrLf
                s &= "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf
                s &= "LOCATION:" & "http://" & gHostIP & ":" & DESC_PORT.ToString & "/desc.xml" & vbCrLf
                ' The second message differs from the first only in NT, which names the device
                ' type instead of the uuid.
                s &= "NT:schemas-upnp-org:device:HomeSeer:1" & vbCrLf
                s &= "NTS:ssdp:alive" & vbCrLf
                s &= "SERVER:HomeSeer/1.0 UPnP/1.0 Basic/1.0" & vbCrLf
                s &= "USN:uuid:" & OurMacAddr.ToLower & vbCrLf
                s &= vbCrLf

                data = WebEncoding.GetBytes(s)
                udc.Send(data, data.Length, m_RemoteEP)
                Thread.Sleep(rnd.Next(50, 800))

                s = "NOTIFY * HTTP/1.1" & vbCrLf
                s &= "HOST:239.255.255.250:1900" & vbCrLf
                s &= "CACHE-CONTROL: max-age=1800" & vbCrLf
                s &= "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf
                s &= "LOCATION:" & "http://" & gHostIP & ":" & DESC_PORT.ToString & "/desc.xml" & vbCrLf
                s &= "NT:upnp:rootdevice" & vbCrLf
                s &= "NTS:ssdp:alive" & vbCrLf
                s &= "SERVER:HomeSeer/1.0 UPnP/1.0 Basic/1.0" & vbCrLf
                ' For the root-device message, USN appends "::upnp:rootdevice" to the uuid to
                ' match the NT value.
                s &= "USN:uuid:" & OurMacAddr.ToLower & "::upnp:rootdevice" & vbCrLf
                s &= vbCrLf

                data = WebEncoding.GetBytes(s)
                udc.Send(data, data.Length, m_RemoteEP)
                Thread.Sleep(rnd.Next(50, 800))

            Catch ex As SocketException
                ' A failed send jumps here and skips the remaining messages. Error code 10065 is
                ' logged as network not available, and any other socket error is logged with its
                ' message.
                If ex.ErrorCode = 10065 Then
                    WriteMon("warning", "Error Sending UPNP announcement: Network not available", "", 0, "HomeSeer", 0, True, 0, 0)
                Else
                    WriteMon("Warning", "Error sending UPNP announcement: Socket Exception " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End If
            Catch ex As Exception
                WriteMon("Warning", "Error sending UPNP announcement: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub
        ''' <summary>
        ''' Runs only when gNoPW192 is True. It requests /ctrl from this machine's own web server
        ''' and warns when nothing comes back. An exception is logged as an error rather than a
        ''' warning.
        ''' </summary>
        Public Sub CheckHTTPConnections()
            Dim surl As String = ""
            Dim port As String = ""
            Dim hswr As New hswebrequest
            Try
                If gNoPW192 = False Then Exit Sub
                If gWebSvrPort <> 80 And gWebSvrPort > 0 Then
                    port = ":" & gWebSvrPort.ToString
                End If
                ' When the server binds to every interface, IPAddress.Any cannot be used as a
                ' destination, so loopback is used instead.
                If gBindIP.Equals(System.Net.IPAddress.Any) Then
                    surl = "http://" & "127.0.0.1" & port & "/ctrl"
                Else
                    surl = "http://" & gBindIP.ToString & port & "/ctrl"
                End If

                Dim s As String = hswr.URLAction(surl, "GET", "", "", True)
                ' A Nothing reply and an empty reply are both treated as blocked.
                If s Is Nothing OrElse s = "" Then
                    WriteMon("Warning", "Web Server connections appear blocked.  Check firewall and anti-spyware", "", 0, "HomeSeer", 0, True, 0, 0)
                End If
            Catch ex As Exception
                WriteMon("Error", "CheckHTTPConnections error , " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
            hswr = Nothing
        End Sub
        ''' <summary>
        ''' Does a linear, case-sensitive scan of gCookiePairs and returns the first value whose
        ''' name matches. It returns "" when nothing matches, and also when the scan throws, for
        ''' example because UBound fails on a Nothing array.
        ''' </summary>
        Function GetCookieValue(ByVal cookie_name As String) As String
            Dim c As Integer
            Try

                For c = 0 To UBound(gCookiePairs)
                    If gCookiePairs(c).Name = cookie_name Then
                        Return gCookiePairs(c).Value
                    End If
                Next
            Catch ex As Exception
            End Try
            Return ""
        End Function
        Function GetHeaders(ByRef state As StateObject) As Collection
            Return state.hdrs
        End Function
        ''' <summary>
        ''' Only records the target on the request state.
        ''' </summary>
        Sub SetRedirect(ByRef page As String, ByRef state As StateObject)
            state.redirect = page
        End Sub
        Sub TerminateASP(ByRef state As StateObject)
            state.end_processing = True
        End Sub
        ''' <summary>
        ''' Registers a plug-in page. When a PluginID is given, the page type decides any extra
        ''' bookkeeping, and each type except UserInterfaceTab prefixes the link with the PluginID.
        ''' Every page then lands in gRegLinks unless an entry with the same link and instance
        ''' already exists. Last, the menu HTML is rebuilt.
        ''' </summary>
        Sub RegisterLinkEx(ByRef cbo As WebPageDesc)
            Dim bfound As Boolean
            Dim link As RegLinks
            Dim i As Integer
            Dim tmpname As String = ""

            If cbo.PluginID <> "" Then
                Select Case cbo.JUIPageType
                    Case WebPageDesc.JuiType.DeviceUtilityPage
                        ' Stores or replaces the descriptor by PluginID. WebPageDesc is a
                        ' reference type, since cbo is tested with Is Nothing, so the prefix added
                        ' next is also visible on the stored entry.
                        If gRegDeviceIncLinks.ContainsKey(cbo.PluginID) Then
                            gRegDeviceIncLinks(cbo.PluginID) = cbo
                        Else
                            gRegDeviceIncLinks.Add(cbo.PluginID, cbo)
                        End If
                        ' For example, PluginID "Z" and link "setup" become "Z/setup". Duplicate
                        ' detection below compares against this prefixed value.
                        cbo.link = String.Format("{0}/{1}", cbo.PluginID, cbo.link)
                    Case WebPageDesc.JuiType.UserInterfaceTab
                        For Each existingLink As RegLinks In gRegLinks
                            ' Re-registering a tab with the same plug-in and text replaces the
                            ' older entry instead of adding a second one. Exit For is required
                            ' because enumeration cannot continue after the list is modified.
                            If existingLink.wpdObj.PluginID = cbo.PluginID And existingLink.wpdObj.linktext = cbo.linktext Then
                                gRegLinks.Remove(existingLink)
                                Exit For
                            End If
                        Next
                        link = New RegLinks
                        link.wpdObj = cbo

                        gRegLinks.Add(link)
                    Case WebPageDesc.JuiType.MenuPage
                        cbo.link = String.Format("{0}/{1}", cbo.PluginID, cbo.link)
                    Case Else

                End Select
            End If

            ' Compares the link and instance exactly, with case. For a UserInterfaceTab this finds
            ' the entry that was just added, so no second copy is made.
            For i = 0 To gRegLinks.Count - 1
                If Not (gRegLinks(i) Is Nothing) Then
                    Dim c1 As String
                    c1 = gRegLinks(i).wpdObj.link
                    tmpname = gRegLinks(i).wpdObj.plugInInstance
                    If (c1 = cbo.link) And (tmpname = cbo.plugInInstance) Then
                        bfound = True
                    End If
                End If
                If bfound Then Exit For
            Next
            If Not bfound Then
                link = New RegLinks

                link.wpdObj = cbo

                gRegLinks.Add(link)
            End If
            SetPlugLinks()
        End Sub
        ''' <summary>
        ''' Web_UI_Util.PlugLinks: a link to each page in gRegLinks, with the instance as the plug-in menu adds it.
        ''' </summary>
        Private Shared Sub SetPlugLinks()
            ' For example, link "Z/setup" with instance " 2 " produces <a
            ' href="Z/setup?instance=2">text</a><br>. Nothing entries are skipped, and a blank
            ' instance adds no query string.
            Web_UI_Util.PlugLinks = String.Join("", From l In gRegLinks Where l IsNot Nothing Select "<a href=""" & l.wpdObj.link & If(l.wpdObj.plugInInstance.Trim <> "", "?instance=" & l.wpdObj.plugInInstance.Trim, "") & """>" & l.wpdObj.linktext & "</a><br>")
        End Sub
        ''' <summary>
        ''' Logs the failure and returns the same message wrapped by JsonError.CreateJson. For
        ''' example, plug-in "P" and page "cfg" give "Plugin P could not process the request to cfg:
        ''' …".
        ''' </summary>
        Friend Function PluginPostBackError(pluginId As String, page As String, ex As Exception) As String
            Dim errorMessage As String = $"Plugin {pluginId} could not process the request to {page}: {ex.Message}"
            WriteMon("Error", errorMessage, "", 0, "HomeSeer", 0, True, 0, 0)
            Return JsonError.CreateJson(errorMessage)
        End Function
        ''' <summary>
        ''' Reduces each stored link to its last path segment without a query. For example,
        ''' "Z/setup?x=1" becomes "setup". It then matches either a non-empty exact PluginID or a
        ''' case-insensitive plug-in name, together with a case-insensitive page name. Any exception
        ''' ends the search with False.
        ''' </summary>
        Function CheckPluginPageRegistered(ByVal pluginNameOrID As String, ByVal page As String) As Boolean
            Try
                For i = 0 To gRegLinks.Count - 1
                    If Not (gRegLinks(i) Is Nothing) Then
                        Dim rl = gRegLinks(i)
                        Dim link As String = rl.wpdObj.link
                        If link.Contains("/") Then link = link.Substring(link.LastIndexOf("/") + 1)
                        If link.Contains("?") Then link = link.Substring(0, link.IndexOf("?"))
                        If ((rl.wpdObj.PluginID <> "" And rl.wpdObj.PluginID = pluginNameOrID) Or (rl.wpdObj.plugInName.ToLower = pluginNameOrID.ToLower)) And link.ToLower = page.ToLower Then
                            Return True
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Removes every gRegLinks entry and every config link for the plug-in and instance, with
        ''' "*" matching any instance, and then rebuilds the menu HTML.
        ''' </summary>
        Sub UnRegisterLinks(pluginName As String, pluginInstance As String)
            Try
                Dim link As RegLinks
StartLinks:
                For i = 0 To gRegLinks.Count - 1
                    If Not (gRegLinks(i) Is Nothing) Then
                        link = gRegLinks(i)
                        If link.wpdObj.plugInName.ToLower = pluginName.ToLower And (link.wpdObj.plugInInstance.ToLower = pluginInstance.ToLower Or pluginInstance = "*") Then
                            gRegLinks.RemoveAt(i)
                            ' After RemoveAt the later items shift down while the For bound stays
                            ' fixed at its starting value, so the scan restarts from the
                            ' beginning.
                            GoTo StartLinks 'start over since we modified the list
                        End If
                    End If
                Next
                Dim sguid As String
StartConf:
                ' Removing a key invalidates the enumerator, so each removal restarts the For Each
                ' through GoTo StartConf.
                For Each de As DictionaryEntry In gRegConfLinks
                    link = de.Value
                    sguid = CStr(de.Key)
                    If Not (link Is Nothing) Then
                        'check pluginname
                        Try
                            ' The inner Try lets an entry with a Nothing descriptor be skipped
                            ' without ending the scan.
                            If link.wpdObj.plugInName.ToLower = pluginName.ToLower And _
                                (link.wpdObj.plugInInstance.ToLower = pluginInstance.ToLower Or pluginInstance = "*") Then
                                gRegConfLinks.Remove(sguid)
                                GoTo StartConf 'start over since we modified the list
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next
            Catch ex As Exception
            End Try
            SetPlugLinks()
        End Sub
        ''' <summary>
        ''' Removes at most one gRegLinks entry and at most one config link. A page entry matches
        ''' either on an equal PluginID with the exact link, or on name, instance (or "*") and the
        ''' link compared without case. Two empty PluginIDs count as equal.
        ''' </summary>
        Sub UnRegisterLink(cbo As WebPageDesc)
            Try
                Dim link As RegLinks
                For i As Integer = 0 To gRegLinks.Count - 1
                    If Not (gRegLinks(i) Is Nothing) Then
                        link = gRegLinks(i)
                        If link.wpdObj.PluginID = cbo.PluginID And link.wpdObj.link = cbo.link Then
                            gRegLinks.RemoveAt(i)
                            Exit For
                        End If
                        If link.wpdObj.plugInName.ToLower = cbo.plugInName.ToLower And _
                            (link.wpdObj.plugInInstance.ToLower = cbo.plugInInstance.ToLower Or cbo.plugInInstance = "*") And _
                            link.wpdObj.link.ToLower = cbo.link.ToLower Then
                            gRegLinks.RemoveAt(i)
                            Exit For
                        End If

                    End If
                Next


                Dim sguid As String
                For Each de As DictionaryEntry In gRegConfLinks
                    link = de.Value
                    sguid = CStr(de.Key)
                    If Not (link Is Nothing) Then
                        'check pluginname
                        Try
                            If link.wpdObj.plugInName.ToLower = cbo.plugInName.ToLower And _
                                (link.wpdObj.plugInInstance.ToLower = cbo.plugInInstance.ToLower Or cbo.plugInInstance = "*") And _
                                link.wpdObj.link.ToLower = cbo.link.ToLower Then
                                gRegConfLinks.Remove(sguid)
                                Exit For
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next

            Catch ex As Exception

            End Try
            SetPlugLinks()
        End Sub
        ''' <summary>
        ''' Rejects a blank name, link or link text and logs an error for each case. Otherwise it
        ''' stores the descriptor under a key built from name, instance and order.
        ''' </summary>
        Sub RegisterHelpLink(cbo As WebPageDesc)
            If cbo.plugInName.Trim = "" Then
                WriteMon("Error", "Plug-in name is required for RegisterHelpLink - contact the plug-in author.", "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If
            If cbo.link.Trim = "" Then
                WriteMon("Error", "Bad link provided by " & cbo.plugInName & " for RegisterHelpLink.", "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If
            If cbo.linktext.Trim = "" Then
                WriteMon("Error", "Bad link name (description) provided by " & cbo.plugInName & " for RegisterHelpLink.", "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If
            ' For example, name "Zwave", a blank instance and order 3 give "ZWAVE__3". A later
            ' call with the same key replaces the earlier descriptor.
            Dim InternalKey As String = cbo.plugInName.Trim.ToUpper & "_" & cbo.plugInInstance.Trim.ToUpper & "_" & cbo.order.ToString
            Try
                If gHelpLinks.ContainsKey(InternalKey) Then
                    gHelpLinks.Remove(InternalKey)
                End If
            Catch ex As Exception

            End Try
            Try
                gHelpLinks.Add(InternalKey, cbo)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Removes every help link whose trimmed name and instance match without case, or whose
        ''' name matches when plugin_instance is "*". A Nothing or blank name does nothing.
        ''' </summary>
        Sub UnRegisterHelpLinks(ByVal plugin_name As String, ByVal plugin_instance As String)
            Dim i As Integer
            Dim cbo As WebPageDesc
            If plugin_name Is Nothing Then Exit Sub
            If plugin_name.Trim = "" Then
                Exit Sub
            End If
            If gHelpLinks.Count = 0 Then Exit Sub
Start:
            ' The scan restarts after each removal because RemoveAt shifts the later indexes. If
            ' RemoveAt throws, the scan stops.
            For i = 0 To gHelpLinks.Count - 1
                cbo = gHelpLinks.GetByIndex(i)
                If cbo.plugInName.Trim.ToUpper = plugin_name.Trim.ToUpper And _
                    (cbo.plugInInstance.Trim.ToUpper = plugin_instance.Trim.ToUpper Or plugin_instance = "*") Then
                    Try
                        gHelpLinks.RemoveAt(i)
                    Catch ex As Exception
                        Exit For
                    End Try
                    GoTo Start
                End If
            Next

        End Sub 'UnRegisterHelpLinks
        ''' <summary>
        ''' Removes every config link for the plug-in and instance, restarting after each removal.
        ''' Any exception ends the whole scan silently.
        ''' </summary>
        Sub UnRegisterConfigLink(ByVal plugin_name As String, ByVal plugin_instance As String)
            Try
Start:
                For Each de As DictionaryEntry In gRegConfLinks
                    Dim link As RegLinks
                    link = CType(de.Value, RegLinks)
                    If link.wpdObj.plugInName.ToLower = plugin_name.ToLower And _
                            (link.wpdObj.plugInInstance.ToLower = plugin_instance.ToLower Or plugin_instance = "*") Then
                        gRegConfLinks.Remove(de.Key)
                        GoTo Start
                    End If
                Next
            Catch ex As Exception

            End Try
        End Sub 'UnRegisterConfigLink
        ''' <summary>
        ''' Keeps at most one config link per plug-in name and instance, compared without case. A
        ''' later registration for the same pair is ignored.
        ''' </summary>
        Sub RegisterConfigLink(cbo As WebPageDesc)
            Dim link As RegLinks
            Dim bfound As Boolean
            If cbo Is Nothing = True Then Exit Sub
            Try
                For Each de As DictionaryEntry In gRegConfLinks
                    link = CType(de.Value, RegLinks)
                    If Not (link Is Nothing) Then
                        'check pluginname
                        Try
                            If link.wpdObj.plugInName.ToLower = cbo.plugInName.ToLower And link.wpdObj.plugInInstance.ToLower = cbo.plugInInstance.ToLower Then
                                bfound = True
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
                If bfound = False Then
                    link = New RegLinks
                    link.wpdObj = cbo
                    ' The key is the plug-in name followed by the seconds since midnight. For
                    ' example, "Zwave" at 3600.5 s gives "Zwave3600.5". If that key is taken, one
                    ' second is added until a free key is found, giving "Zwave3601.5".
                    Dim secs As Double = Date.Now.TimeOfDay.TotalSeconds
NextUUID:
                    If gRegConfLinks.ContainsKey(cbo.plugInName & secs.ToString) Then
                        secs += 1
                        GoTo NextUUID
                    End If
                    gRegConfLinks.Add(cbo.plugInName & secs.ToString, link)
                End If
            Catch ex As Exception
                WriteMon("Error", "In RegisterConfigLink: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub 'RegisterConfigLink
        ''' <summary> Remove both the regular page link and the config link from this plugin.</summary>
        Sub RemoveLink(ByVal pname As String, ByVal instance As String)
            Dim i As Integer
            Dim link As RegLinks
            For i = 0 To gRegLinks.Count - 1
                If Not (gRegLinks(i) Is Nothing) Then
                    Try
                        ' Stored values and pname and instance are all lowered, so this pass
                        ' ignores case. Only the first match is
                        ' removed.
                        If (gRegLinks(i).wpdObj.plugInName.ToLower = pname.ToLower) And (gRegLinks(i).wpdObj.plugInInstance.ToLower = instance.ToLower) Then
                            gRegLinks.RemoveAt(i)
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next
            ' This second pass compares name and instance exactly. It removes by the running index
            ' r, which relies on gRegConfLinks enumerating in index order. Clearing wpdObj first
            ' detaches the descriptor from the entry being dropped.
            If gRegConfLinks Is Nothing = False Then
                Dim de As DictionaryEntry
                Dim r As Integer = 0
StartLoop:
                ' r is reset because the scan starts over after a removal shifts the indexes.
                r = 0
                For Each de In gRegConfLinks
                    link = CType(de.Value, RegLinks)
                    Try
                        If link.wpdObj.plugInName = pname And link.wpdObj.plugInInstance = instance Then
                            link.wpdObj = Nothing
                            gRegConfLinks.RemoveAt(r)
                            GoTo StartLoop
                        End If
                    Catch ex As Exception
                    End Try
                    r += 1
                Next
            End If
        End Sub
        ''' <summary>
        ''' Drops entries whose descriptor has gone. Reading wpdObj.link throws when wpdObj is
        ''' Nothing, and that exception is the test. Nothing list items themselves are kept.
        ''' </summary>
        Sub VerifyPluginLinks()
            Console.WriteLine("Verifying plugin links...")
            Dim link As RegLinks
            Dim r As Integer
            ' Walking backwards lets RemoveAt run without skipping the item that shifts into the
            ' freed slot.
            For r = gRegLinks.Count - 1 To 0 Step -1
                If Not (gRegLinks(r) Is Nothing) Then
                    Try
                        Dim s As String = gRegLinks(r).wpdObj.link
                    Catch ex As Exception
                        gRegLinks.RemoveAt(r)
                    End Try
                End If
            Next
            If gRegConfLinks Is Nothing Then Exit Sub
            r = 0
            For r = gRegConfLinks.Count - 1 To 0 Step -1
                ' Here a Nothing entry also throws and is removed along with entries whose
                ' descriptor is Nothing.
                link = gRegConfLinks.GetByIndex(r)
                Try
                    Dim s As String = link.wpdObj.link
                Catch ex As Exception
                    gRegConfLinks.RemoveAt(r)
                End Try
            Next
        End Sub
        ''' <summary>
        ''' Replaces gRegLinks with a new empty list and detaches and clears every config link. Help
        ''' links, gRegDeviceIncLinks and Web_UI_Util.PlugLinks are left unchanged until another
        ''' method rebuilds them.
        ''' </summary>
        Sub RemovePluginLinks()
            Dim link As RegLinks
            Try
                gRegLinks = New List(Of RegLinks)
                If Not gRegConfLinks Is Nothing Then
                    For Each de As DictionaryEntry In gRegConfLinks
                        link = de.Value
                        link.wpdObj = Nothing
                    Next
                    gRegConfLinks.Clear()
                End If
            Catch ex As Exception
                WriteMon("Error", "Removing Plug-in Links, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub
        ''' <summary>
        ''' Clears SecCheckScript, aborts the HTTP, SSL and UPnP threads, and clears
        ''' gHTTPServerRunning. Each abort has its own Try, so a thread that is Nothing or fails to
        ''' abort does not stop the remaining steps, and the stop message is always logged.
        ''' </summary>
        Sub StopHTTPServer()
            SecCheckScript = Nothing
            Try
                HTTPServerThread.Abort()
            Catch ex As Exception

            End Try
            Try
                If HTTPServerSSLThread IsNot Nothing Then
                    HTTPServerSSLThread.Abort()
                End If
            Catch ex As Exception

            End Try
            If gHTTPServerRunning Then
                gHTTPServerRunning = False
            End If

            Try
                UPNPThread.Abort()
            Catch ex As Exception

            End Try

            WriteMon("Web Server", "Web Server stopped", "", 0, "HomeSeer", 0, True, 0, 0)
        End Sub

    End Class

End Namespace
