Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The web server, its template pages, their posts and the JSON API, on the shared program.</summary>
<Collection("program")>
Public Class WebTests
    Private ReadOnly prog As SharedProgram

    Public Sub New(p As SharedProgram)
        prog = p
    End Sub

    ''' <summary>Creates a virtual device through the devices page; returns the parent's ref.</summary>
    Friend Shared Function NewDevice(p As RunningProgram, name As String, Optional auth As String = Nothing) As Integer
        Dim reply As String = Send(p, "/devices.html", "action=new_device&device_type=virtual&virtual_device_name=" & name, auth)
        Return CInt(Regex.Match(reply, "ref=(\d+)").Groups(1).Value)
    End Function

    ''' <summary>GET (post = Nothing) or form POST, with Basic credentials "user:pass" when given.</summary>
    Friend Shared Function Send(p As RunningProgram, path As String, Optional post As String = Nothing, Optional auth As String = Nothing) As String
        Using wc As New WebClient()
            wc.Headers("sessionlocal") = "webtests"
            If auth IsNot Nothing Then wc.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(auth))
            Dim url As String = "http://127.0.0.1:" & p.WebPort & path
            If post Is Nothing Then Return wc.DownloadString(url)
            wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return wc.UploadString(url, post)
        End Using
    End Function

    ' A post creates a device, the devices page (rendered from its template) lists it.
    <Fact>
    Public Sub DevicesPageListsADeviceMadeByItsPost()
        Dim ref As Integer = NewDevice(prog, "WebLampA")
        Assert.True(ref > 0)
        Dim page As String = prog.Http("/devices.html")
        Assert.Contains("WebLampA", page)
        Assert.Contains("devprop.html?ref=" & ref, page)
        Assert.DoesNotContain("Problem parsing", page)
    End Sub

    ' Setup general saves a settings variable to settings.ini and the page shows it.
    <Fact>
    Public Sub SetupGeneralSaveChangesTheSetting()
        ' a "+" or "%" typed in a field is kept as typed
        prog.Http("/setup.html", "action=change_tab&id=email")
        prog.Http("/setup.html", "action=save_settings&gSMTPFrom=" & Uri.EscapeDataString("house+alerts@example.com"))
        Assert.Contains("gSMTPFrom=house+alerts@example.com", File.ReadAllText(Path.Combine(prog.Folder, "Config", "settings.ini")))
        prog.Http("/setup.html", "action=change_tab&id=general")
        prog.Http("/setup.html", "action=save_settings&gWebPageTitle=" & Uri.EscapeDataString("Home+Garden 100%"))
        Assert.Contains("gWebPageTitle=Home+Garden 100%", File.ReadAllText(Path.Combine(prog.Folder, "Config", "settings.ini")))
        prog.Http("/setup.html", "action=save_settings&gWebPageTitle=Title" & 4711)
        Assert.Contains("gWebPageTitle=Title4711", File.ReadAllText(Path.Combine(prog.Folder, "Config", "settings.ini")))
        Assert.Contains("value=""Title4711""", prog.Http("/setup.html?tab=general"))
    End Sub

    ' Setup's Labs "Import events" with files that do not load says so and keeps the events there are.
    <Fact>
    Public Sub FailedEventImportKeepsEvents()
        prog.Http("/events.html", "action=new_event&groupid=-1&eventname=KeptOnImport")
        Dim files As String() = {Path.Combine(prog.Folder, "html", "event_groups.json"), Path.Combine(prog.Folder, "html", "events.json")}
        Try
            For Each f As String In files
                File.WriteAllText(f, "{")
            Next
            prog.Http("/setup.html", "action=change_tab&id=labs")
            Assert.Contains("Failed to load groups!", prog.Http("/setup.html", "action=import_events"))
        Finally
            For Each f As String In files
                File.Delete(f)
            Next
            prog.Http("/setup.html", "action=change_tab&id=general")
        End Try
        Assert.Contains("KeptOnImport", prog.Http("/events.html"))
    End Sub

    ' A static file answers Range with 206 and If-Modified-Since with 304.
    <Fact>
    Public Sub StaticFileRangeAndNotModified()
        Dim req As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & prog.WebPort & "/js/page.js"), HttpWebRequest)
        req.AddRange(0, 9)
        Using r As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            Assert.Equal(HttpStatusCode.PartialContent, r.StatusCode)
            Assert.Equal(10, New StreamReader(r.GetResponseStream()).ReadToEnd().Length)
        End Using
        req = CType(WebRequest.Create("http://127.0.0.1:" & prog.WebPort & "/js/page.js"), HttpWebRequest)
        req.IfModifiedSince = Date.Now.AddMinutes(1)
        Dim ex As WebException = Assert.Throws(Of WebException)(Sub() req.GetResponse().Close())
        Assert.Equal(HttpStatusCode.NotModified, CType(ex.Response, HttpWebResponse).StatusCode)
    End Sub

    ' A redirect (/evdr) comes with a status line, so the client reads the page that sends it on to events.html.
    <Fact>
    Public Sub RedirectIsAnHttpResponse()
        Assert.Contains("URL=events.html", prog.Http("/evdr"))
    End Sub

    ' A GET whose query holds the word POST is answered like any other GET.
    <Fact>
    Public Sub GetWithPostInItsQueryIsAnswered()
        Assert.Contains("""Devices""", prog.Http("/JSON?request=getstatus&location=POST"))
    End Sub

    ' getstatus with voiceonly lists only the devices enabled for voice (for the source asked for); a root whose
    ' feature is gone is still listed with everything
    <Fact>
    Public Sub GetStatusVoiceOnlyAndRootOfAGoneFeature()
        Dim ref As Integer = NewDevice(prog, "WebVoiceA")
        Dim root As String = """ref"":" & ref & ","
        Dim feature As Integer = CInt(Regex.Match(prog.Http("/JSON?request=getstatus&ref=" & ref), """associated_devices"":\[(\d+)\]").Groups(1).Value)
        Assert.DoesNotContain(root, prog.Http("/JSON?request=getstatus&voiceonly=true"))
        Using c = Connect(Of IHSApplication)()
            c.ServiceProxy.DeviceProperty_dvMISC(ref, Enums.eDeviceProperty.MISC_Set, Enums.dvMISC.GOOGLE)
            Assert.Contains(root, prog.Http("/JSON?request=getstatus&voiceonly=true&source=google"))
            Assert.DoesNotContain(root, prog.Http("/JSON?request=getstatus&voiceonly=true&source=echosh"))
            ' the root goes on listing its feature's ref after the feature is deleted
            c.ServiceProxy.DeleteDevice(feature)
            c.ServiceProxy.DeviceProperty_Int(ref, Enums.eDeviceProperty.AssociatedDevices_Add, feature)
            Assert.Contains(root, prog.Http("/JSON?request=getstatus&everything=true"))
            c.ServiceProxy.DeleteDevice(ref)
        End Using
    End Sub

    ' The SSL server (server.pfx, password from gCertPW) serves a client while another has connected and sent nothing.
    <Fact>
    Public Sub SslServesAClientWhileAnotherSendsNothing()
        Dim pfx As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.pfx"), key As String = Path.GetTempFileName()
        Process.Start("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=localhost -days 1 -keyout " & key & " -out " & key & ".crt").WaitForExit()
        Process.Start("openssl", "pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -passout pass:test -inkey " & key & " -in " & key & ".crt -out " & pfx).WaitForExit()
        Dim port As Integer = FreePort(), p As RunningProgram
        Try
            p = New RunningProgram("gWebSvrSSLEnabled=True", "gWebSvrSSLPort=" & port)
        Finally
            For Each made As String In {pfx, key, key & ".crt"}
                File.Delete(made)
            Next
        End Try
        Using p
            RunningProgram.WaitFor(Function() RunningProgram.PortOpen(port), 30)
            Using idle As New System.Net.Sockets.TcpClient("127.0.0.1", port), c As New System.Net.Sockets.TcpClient("127.0.0.1", port), s As New System.Net.Security.SslStream(c.GetStream(), False, Function(a, b, d, e) True)
                Assert.True(s.AuthenticateAsClientAsync("localhost", Nothing, System.Security.Authentication.SslProtocols.Tls12, False).Wait(10000))
                ' a post sent as a record of one byte, one of the rest of its headers and one of its body: the body is read as sent
                Dim body As String = "action=new_device&device_type=virtual&virtual_device_name=SslLamp"
                For Each part As String In {"P", "OST /devices.html HTTP/1.0" & vbCrLf & "sessionlocal: webtests" & vbCrLf & "Content-Type: application/x-www-form-urlencoded" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf, body}
                    Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(part)
                    s.Write(bytes, 0, bytes.Length)
                    s.Flush()
                    Threading.Thread.Sleep(500)
                Next
                Try
                    Dim reply As String = New StreamReader(s).ReadToEnd()
                Catch ex As IOException
                End Try
            End Using
            Assert.Contains("""name"":""SslLamp""", p.Http("/JSON?request=getstatus"))
        End Using
    End Sub

End Class

''' <summary>Logins and rights, with passwords required on the local network (own program).</summary>
Public Class WebLoginTests

    <Fact>
    Public Sub WrongPasswordRefusedAndGuestGetsNoAdminTab()
        Using p As New RunningProgram("gNoPW192=False")
            Dim ex As WebException = Assert.Throws(Of WebException)(Sub() WebTests.Send(p, "/devices.html", Nothing, "default:wrong"))
            Assert.Equal(HttpStatusCode.Unauthorized, CType(ex.Response, HttpWebResponse).StatusCode)
            Assert.Contains("<html", WebTests.Send(p, "/devices.html", Nothing, "default:default"))

            ' an admin adds a user (added as admin), then makes it a guest; users are kept sorted by name
            Const adm As String = "default:default"
            WebTests.Send(p, "/setup.html", "action=change_tab&id=users", adm)
            WebTests.Send(p, "/setup.html", "action=add_user&index=0&username=bob&password=pw", adm)
            WebTests.Send(p, "/setup.html", "action=set_user_guest&index=0", adm)
            ' the setup page's Network tab: the new-user row's rights list stays enabled after the only admin's row
            WebTests.Send(p, "/setup", Nothing, adm)
            Dim network As String = Newtonsoft.Json.Linq.JArray.Parse(WebTests.Send(p, "/setup", "setuptabs=Network", adm)).ToString()
            Dim newRights As String = Regex.Match(network, "<select[^>]*USERRIGHTSNEW[^>]*>").Value
            Assert.NotEqual("", newRights)
            Assert.DoesNotContain("disabled", newRights)
            Dim ref As Integer = WebTests.NewDevice(p, "WebLampC", adm)
            Dim tab As String = "action=devprop_tab_html&ref=" & ref & "&tab=status"
            Assert.DoesNotContain("No Access", WebTests.Send(p, "/devprop.html", tab, adm))
            Assert.Contains("No Access", WebTests.Send(p, "/devprop.html", tab, "bob:pw"))
            ' a device kept from bob is left out of his lists of all devices' controls and of all devices
            For Each r As Integer In {ref, ref + 1}
                WebTests.Send(p, "/JSON?request=setdeviceproperty&ref=" & r & "&property=HSUserAccess&value=default", Nothing, adm)
            Next
            Dim feature As String = """ref"":" & (ref + 1) & ","
            Assert.Contains(feature, WebTests.Send(p, "/JSON?request=getcontrol", Nothing, adm))
            Assert.DoesNotContain(feature, WebTests.Send(p, "/JSON?request=getcontrol", Nothing, "bob:pw"))
            Dim root As String = """ref"":" & ref & ","
            Assert.Contains(root, WebTests.Send(p, "/JSON?request=getstatus&everything=true", Nothing, adm))
            Assert.DoesNotContain(root, WebTests.Send(p, "/JSON?request=getstatus&everything=true", Nothing, "bob:pw"))

            ' a backup in the web folder is sent only after a login
            Directory.CreateDirectory(Path.Combine(p.Folder, "html", "backups"))
            File.WriteAllBytes(Path.Combine(p.Folder, "html", "backups", "b1.zip"), {1, 2, 3})
            ex = Assert.Throws(Of WebException)(Sub() WebTests.Send(p, "/backups/b1.zip"))
            Assert.Equal(HttpStatusCode.Unauthorized, CType(ex.Response, HttpWebResponse).StatusCode)
            Assert.Equal(3, WebTests.Send(p, "/backups/b1.zip", Nothing, adm).Length)
        End Using
    End Sub

End Class
