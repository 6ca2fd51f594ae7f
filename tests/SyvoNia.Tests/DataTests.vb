Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports Xunit

''' <summary>Energy data from a plug-in graphed on energy.html; a device's changes recorded and read back.</summary>
<Collection("program")>
Public Class DataTests

    Private ReadOnly prog As SharedProgram

    Public Sub New(prog As SharedProgram)
        Me.prog = prog
    End Sub

    ''' <summary>A plug-in adds energy readings for a device; they are stored, summed and graphed on energy.html.</summary>
    <Fact>
    Public Sub EnergyDataIsStoredAndGraphed()
        Using client = Connect(Of IHSApplication)()
            Dim hs As IHSApplication = client.ServiceProxy
            Dim dvRef As Integer = hs.NewDeviceRef("Energy meter D2")
            Dim ed As New EnergyAPIModule.EnergyData(EnergyAPIModule.enumEnergyDirection.Consumed)
            ed.dvRef = dvRef
            ed.Amount = 2.5
            ed.Amount_Start = Now.AddMinutes(-30)
            ed.Amount_End = Now
            Assert.True(hs.Energy_AddData(dvRef, ed))
            RunningProgram.WaitFor(Function() hs.Energy_GetData(dvRef, Now.AddHours(-1), Now.AddMinutes(1)).Count = 1, 30)
            Assert.Equal(2.5, hs.Energy_GetData(dvRef, Now.AddHours(-1), Now.AddMinutes(1)).Single().Amount)
            RunningProgram.WaitFor(Function() hs.Energy_GetEnergyRefs(False).ContainsKey(dvRef), 60)
            ' a reading that spans a calculator's whole window (2 to 1 hours ago) counts for the hour inside it
            Dim span As New EnergyAPIModule.EnergyData(EnergyAPIModule.enumEnergyDirection.Consumed) With {.dvRef = dvRef, .Amount = 1000, .Amount_Start = Now.AddHours(-3), .Amount_End = Now.AddMinutes(-30)}
            Assert.True(hs.Energy_AddData(dvRef, span))
            Assert.Equal("", hs.Energy_AddCalculator(dvRef, "D2 window", TimeSpan.FromHours(1), TimeSpan.FromHours(2)))
            Assert.Equal(1000.0, hs.Energy_GetCalcByName(dvRef, "D2 window").mvAmount, 3)
        End Using
        Dim page As String = prog.Http("/energy.html")
        Assert.Contains("Energy meter D2", page)
        Assert.Contains("data:image/png;base64,", page)
    End Sub

    ''' <summary>With history on (device properties), value and string changes are recorded and read back as
    ''' table and CSV; with history off nothing is recorded.</summary>
    <Fact>
    Public Sub DeviceChangesAreRecordedInHistory()
        Using client = Connect(Of IHSApplication)()
            Dim hs As IHSApplication = client.ServiceProxy
            Dim recorded As Integer = hs.NewDeviceRef("History D3")
            Dim plain As Integer = hs.NewDeviceRef("No history D3")
            prog.Http("/devprop.html", "action=save_device_properties&ref=" & recorded & "&history_mode=3")
            For Each r As Integer In {recorded, plain}
                prog.Http("/json?request=setdevicestatus&ref=" & r & "&value=41.5&string=warm")
            Next
            RunningProgram.WaitFor(Function() prog.Http("/historydata.html?ref=" & recorded & "&what=table&rel=1&unit=hours").Contains("""total"":2"), 30)
            Dim table As String = prog.Http("/historydata.html?ref=" & recorded & "&what=table&rel=1&unit=hours")
            Assert.Contains("""v"":41.5", table)
            Assert.Contains("""s"":""warm""", table)
            Dim csv As String = prog.Http("/historydata.html?ref=" & recorded & "&what=csv&rel=1&unit=hours")
            Assert.Contains("41.5", csv)
            Assert.Contains("warm", csv)
            Assert.Contains("""total"":0", prog.Http("/historydata.html?ref=" & plain & "&what=table&rel=1&unit=hours"))
        End Using
    End Sub

    ''' <summary>The JSON backup request hands back the configuration database packed in one zip, named for it.</summary>
    <Fact>
    Public Sub JsonBackupHandsBackConfiguration()
        Dim reply = Newtonsoft.Json.Linq.JObject.Parse(prog.Http("/json?request=backup&operation=start"))
        Assert.Equal("VALBEDEXData.json.zip", CStr(reply("filename")))
        Using z As New ICSharpCode.SharpZipLib.Zip.ZipFile(New MemoryStream(Convert.FromBase64String(CStr(reply("data")))))
            For Each e As ICSharpCode.SharpZipLib.Zip.ZipEntry In z
                Assert.True(File.Exists(Path.Combine(prog.Folder, "Data", "VALBEDEXData.json", e.Name)), e.Name)
            Next
        End Using
    End Sub

End Class

''' <summary>Backups made on schedule and on backup.html hold the configuration, the oldest pruned; restoring one is prepared at once and done at the next start.</summary>
Public Class BackupTests

    <Fact>
    Public Sub BackupIsRestoredAtNextStart()
        ' The first backup runs on schedule (every day, at the next minute that leaves time to start), the second on demand.
        Dim at As Date = Now.AddMinutes(If(Now.Second < 40, 1, 2))
        Using prog As New RunningProgram("gAutoBackupMaxToKeep=1", "gAutoBackupDays=127", "gAutoBackupStartTime=" & at.ToString("HH:mm"))
            Dim marker As String = Path.Combine(prog.Folder, "scripts", "d4.txt")
            File.WriteAllText(marker, "before")
            Dim backups As String = Path.Combine(prog.Folder, "html", "backups")
            RunningProgram.WaitFor(Function() prog.Http("/backup.html", "action=update_status").Contains("Completed OK"), 200)
            Dim first As String = Directory.GetFiles(backups, "*.zip").Single()
            ' Only the newest backup is kept (gAutoBackupMaxToKeep=1).
            Threading.Thread.Sleep(1100)
            prog.Http("/backup.html", "action=backup_now")
            RunningProgram.WaitFor(Function() Directory.GetFiles(backups, "*.zip").Length = 1 AndAlso Not File.Exists(first), 60)
            Dim zip As String = Directory.GetFiles(backups, "*.zip").Single()

            File.WriteAllText(marker, "after")
            prog.Http("/backup.html", "action=restore&file=" & Path.GetFileName(zip))
            Dim prepared As String = Path.Combine(prog.Folder, "RestoreConfig", "scripts", "d4.txt")
            RunningProgram.WaitFor(Function() File.Exists(prepared), 60)
            Assert.Equal("after", File.ReadAllText(marker))
            Assert.True(prog.Stop())

            prog.Start()
            Assert.Equal("before", File.ReadAllText(marker))
            Assert.False(Directory.Exists(Path.Combine(prog.Folder, "RestoreConfig")))
        End Using
    End Sub

End Class

''' <summary>A short while after the start, log entries older than gLogDaysToKeep, history rows older than their
''' feature's history_days and rows of a feature that no longer exists are gone; newer rows stay, and a feature with
''' history_days 0 keeps all of its rows.</summary>
Public Class UpkeepTests

    <Fact>
    Public Sub OldLogAndHistoryRowsArePruned()
        Using prog As New RunningProgram("gLogDaysToKeep=7")
            Dim twoDays As Integer = AutomationTests.NewWebDevice(prog, "D11TwoDays")
            Dim allDays As Integer = AutomationTests.NewWebDevice(prog, "D11AllDays")
            For Each f As Integer In {twoDays, allDays}
                Dim post As String = WebPageTests.FormPost(prog.Http("/devprop.html?ref=" & f & "&tab=history"), "history_mode")
                prog.Http("/devprop.html", post.Replace("history_days=", "history_days=" & If(f = twoDays, 2, 0)))
            Next
            Assert.True(prog.Stop())
            Dim logDb As String = Path.Combine(prog.Folder, "Logs", "HomeSeerLog.hsd")
            Dim historyDb As String = Path.Combine(prog.Folder, "Data", "History", "History.hsd")
            For Each d As Integer In {20, 0}
                Sql(logDb, "INSERT INTO [Log] ([Log_DateTime], [Log_Entry]) VALUES (@p0, @p1)", Now.AddDays(-d).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture), "d11 log " & d)
            Next
            ' rows of 10 days and 1 day ago for twoDays and allDays, and of 1 day ago for a ref no feature holds
            For Each row In {(twoDays, 10, "a10"), (twoDays, 1, "a1"), (allDays, 10, "b10"), (allDays, 1, "b1"), (allDays + 1000, 1, "c1")}
                Sql(historyDb, "INSERT INTO [History] ([ref], [ts], [str]) VALUES (@p0, @p1, @p2)", row.Item1, New DateTimeOffset(Now.AddDays(-row.Item2)).ToUnixTimeMilliseconds(), row.Item3)
            Next

            prog.Start()
            RunningProgram.WaitFor(Function() Sql(logDb, "SELECT [Log_Entry] FROM [Log] WHERE [Log_Entry] = 'd11 log 20'") = "" AndAlso
                                       Sql(historyDb, "SELECT [str] FROM [History] WHERE [str] IN ('a10', 'c1')") = "", 90)
            Assert.Equal("d11 log 0", Sql(logDb, "SELECT [Log_Entry] FROM [Log] WHERE [Log_Entry] LIKE 'd11 log%'"))
            Assert.Equal("a1,b1,b10", Sql(historyDb, "SELECT [str] FROM [History] WHERE [str] IN ('a10', 'a1', 'b10', 'b1', 'c1') ORDER BY [str]"))
        End Using
    End Sub

    ''' <summary>Runs command on the SQLite file with the values as @p0, @p1, ...; gives the first column of its rows, comma-separated.</summary>
    Private Shared Function Sql(file As String, command As String, ParamArray values() As Object) As String
        Using cn As New Data.SQLite.SQLiteConnection("Data Source=" & file), cmd As Data.SQLite.SQLiteCommand = cn.CreateCommand()
            cn.Open()
            cmd.CommandText = command
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim rows As New List(Of String)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    rows.Add(CStr(r(0)))
                End While
            End Using
            Return String.Join(",", rows)
        End Using
    End Function

End Class

''' <summary>Servers on 127.0.0.1 that mail, the updater and notifications reach (HTTP for the update list and notifications, SMTP, POP3),
''' started before the program whose settings point at them.</summary>
Public Class ServicesProgram
    Implements IDisposable

    Public ReadOnly Files As New Concurrent.ConcurrentDictionary(Of String, Byte())
    Public ReadOnly Requests As New Concurrent.ConcurrentQueue(Of String)
    Public ReadOnly SmtpMessages As New Concurrent.ConcurrentQueue(Of String)
    Public ReadOnly PopMessages As New List(Of String)
    Public ReadOnly Prog As RunningProgram
    Public ReadOnly HttpPort, SmtpPort, PopPort As Integer
    Private ReadOnly http As HttpListener
    Private ReadOnly smtp, pop As TcpListener

    Public Sub New()
        http = ProgramPorts.ServeHttp(Function(ctx)
                                          Requests.Enqueue(ctx.Request.Url.AbsolutePath)
                                          Dim body As Byte() = Nothing
                                          Files.TryGetValue(ctx.Request.Url.AbsolutePath.TrimStart("/"c), body)
                                          Return body
                                      End Function)
        HttpPort = New Uri(http.Prefixes.First()).Port
        smtp = Listen(AddressOf ServeSmtp, SmtpPort)
        pop = Listen(AddressOf ServePop, PopPort)
        PopMessages.Add("From: Alice <alice@example.com>" & vbCrLf & "To: Home <home@example.com>" & vbCrLf & "Subject: Lights on" & vbCrLf &
                        "Message-ID: <d5-1@example.com>" & vbCrLf & "Date: Mon, 14 Dec 2026 10:00:00 +0000" & vbCrLf & vbCrLf & "Turn the lights on" & vbCrLf)
        Dim base As String = "http://127.0.0.1:" & HttpPort & "/"
        Prog = New RunningProgram("NotificationsURL=" & base & "notifications.json", "UpdaterV2URL=" & base & "updaterv2.json",
                                  "updatesurl=" & base, "UpdateControlURL=" & base, "gSMTPServer=127.0.0.1", "gSMTPPortNumber=" & SmtpPort, "gSMTPFrom=home@example.com",
                                  "gPOPServer=127.0.0.1", "gPOPPort=" & PopPort, "gPOPUsername=home", "gPOPPassword=secret", "gPOPCheckForMail=True", "gPOPCheckTime=1")
    End Sub


    Private Shared Function Listen(serve As Action(Of TcpClient), ByRef port As Integer) As TcpListener
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Do
                                                  Dim c As TcpClient = l.AcceptTcpClient()
                                                  Threading.ThreadPool.QueueUserWorkItem(Sub(o)
                                                                                              Try
                                                                                                  serve(c)
                                                                                              Catch
                                                                                              End Try
                                                                                          End Sub)
                                              Loop
                                          Catch
                                          End Try
                                      End Sub) With {.IsBackground = True}
        t.Start()
        Return l
    End Function

    Private Sub ServeSmtp(c As TcpClient)
        Using conn As TcpClient = c, r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            w.WriteLine("220 localhost SMTP")
            Do
                Dim line As String = r.ReadLine()
                If line Is Nothing Then Exit Do
                Select Case line.Split(" "c)(0).ToUpper()
                    Case "EHLO", "HELO"
                        w.WriteLine("250 localhost")
                    Case "DATA"
                        w.WriteLine("354 go ahead")
                        Dim sb As New Text.StringBuilder()
                        Do
                            line = r.ReadLine()
                            If line Is Nothing OrElse line = "." Then Exit Do
                            sb.AppendLine(line)
                        Loop
                        SmtpMessages.Enqueue(sb.ToString())
                        w.WriteLine("250 queued")
                    Case "QUIT"
                        w.WriteLine("221 bye")
                        Exit Do
                    Case Else
                        w.WriteLine("250 ok")
                End Select
            Loop
        End Using
    End Sub

    Private Sub ServePop(c As TcpClient)
        Using conn As TcpClient = c, r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            w.WriteLine("+OK POP3 ready")
            Do
                Dim line As String = r.ReadLine()
                If line Is Nothing Then Exit Do
                Dim parts As String() = line.Split(" "c)
                Dim msgs As String()
                SyncLock PopMessages
                    msgs = PopMessages.ToArray()
                End SyncLock
                Select Case parts(0).ToUpper()
                    Case "CAPA"
                        w.WriteLine("+OK" & vbCrLf & "USER" & vbCrLf & "UIDL" & vbCrLf & "TOP" & vbCrLf & ".")
                    Case "STAT"
                        w.WriteLine("+OK " & msgs.Length & " " & msgs.Sum(Function(m) m.Length))
                    Case "LIST"
                        w.WriteLine("+OK")
                        For i As Integer = 0 To msgs.Length - 1
                            w.WriteLine((i + 1) & " " & msgs(i).Length)
                        Next
                        w.WriteLine(".")
                    Case "UIDL"
                        If parts.Length > 1 Then
                            w.WriteLine("+OK " & parts(1) & " uid" & parts(1))
                        Else
                            w.WriteLine("+OK")
                            For i As Integer = 1 To msgs.Length
                                w.WriteLine(i & " uid" & i)
                            Next
                            w.WriteLine(".")
                        End If
                    Case "RETR", "TOP"
                        Dim m As String = msgs(CInt(parts(1)) - 1)
                        If parts(0).ToUpper() = "TOP" Then m = m.Substring(0, m.IndexOf(vbCrLf & vbCrLf) + 2)
                        w.WriteLine("+OK")
                        w.Write(m)
                        w.WriteLine(".")
                    Case "QUIT"
                        w.WriteLine("+OK bye")
                        Exit Do
                    Case Else
                        w.WriteLine("+OK")
                End Select
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Prog.Dispose()
        http.Stop()
        smtp.Stop()
        pop.Stop()
    End Sub
End Class

''' <summary>Mail, updates and notifications against servers on this machine.</summary>
Public Class ServicesTests
    Implements IClassFixture(Of ServicesProgram)

    Private ReadOnly svc As ServicesProgram

    Public Sub New(svc As ServicesProgram)
        Me.svc = svc
    End Sub

    ''' <summary>An event's notification action adds one; refreshing notifications.html downloads the list from the URL
    ''' in the settings; both are kept in Data\notifications.json and shown unread until marked read.</summary>
    <Fact>
    Public Sub NotificationsAddRefreshAndMarkRead()
        Using client = Connect(Of IHSApplication)()
            Dim ev As Integer = client.ServiceProxy.NewEventEx("D7Notify", "D7", "")
            Dim f As String = "&ref=" & ev & "&index=0&groupindex=0"
            svc.Prog.Http("/event.html", "action=select_action&value=29" & f)
            svc.Prog.Http("/event.html", "action=edit_then&n_title=D7%20alert&n_message=Made%20by%20an%20event" & f)
        End Using
        svc.Prog.Http("/JSON?request=runevent&group=D7&name=D7Notify")
        RunningProgram.WaitFor(Function() svc.Prog.Http("/notifications.html").Contains("D7 alert"), 30)
        svc.Files("notifications.json") = Text.Encoding.UTF8.GetBytes(
            "[{""ID"":""n-d7"",""Category"":2,""Title"":""D7 news"",""Message"":""" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Remote text D7")) & """,""DateTimeIssued"":""2030-01-01T00:00:00""}]")
        svc.Prog.Http("/notifications.html", "action=refresh")
        Dim page As String = svc.Prog.Http("/notifications.html")
        Assert.Contains("D7 news", page)
        Assert.Contains("(2 unread)", page)
        Dim stored As String = File.ReadAllText(Path.Combine(svc.Prog.Folder, "Data", "notifications.json"))
        Assert.Contains("Remote text D7", stored)
        Assert.Contains("Made by an event", stored)
        svc.Prog.Http("/notifications.html", "action=mark_read&guid=n-d7")
        Assert.Contains("(1 unread)", svc.Prog.Http("/notifications.html"))
    End Sub

    ''' <summary>The update list from the URL in the settings is shown on shop.html; installing a package downloads
    ''' its zip and copies its files as its install.txt says.</summary>
    <Fact>
    Public Sub PluginUpdateIsListedAndInstalled()
        Dim zipBytes As New MemoryStream()
        Using z As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(zipBytes)
            z.IsStreamOwner = False
            For Each f In {New KeyValuePair(Of String, String)("install.txt", "d6.txt,.,0" & vbCrLf), New KeyValuePair(Of String, String)("d6.txt", "installed D6")}
                z.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(f.Key))
                Dim b As Byte() = Text.Encoding.ASCII.GetBytes(f.Value)
                z.Write(b, 0, b.Length)
            Next
        End Using
        svc.Files("TestPlug.zip") = zipBytes.ToArray()
        ' a short legacy line (10 fields) under a subcategory is passed over; the other packages still show
        svc.Files("updater.txt") = Text.Encoding.ASCII.GetBytes("Domotix Updates File" & vbCrLf & "Legacy list" & vbCrLf & "%<HS type=subcat>Extras" & vbCrLf &
            "Short Plug,HSPI_Short.exe,,1.0.0.0,&h1F,2,,,,999" & vbCrLf)
        svc.Files("updaterv2.json") = Text.Encoding.UTF8.GetBytes("{""Version"":""4.0.0.0"",""Packages"":[{""PackageName"":""Test Plug"",""ID"":""TestPlug"",""Version"":""1.2.0.0"",""UC"":63," &
            """ZipFile"":""http://127.0.0.1:" & svc.HttpPort & "/TestPlug.zip"",""EXEFile"":""HSPI_TestPlug.exe"",""ShortDescription"":""D6 package""}," &
            "{""PackageName"":""Test Plug Local"",""ID"":""TestPlugLocal"",""Version"":""1.2.0.0"",""UC"":63,""ZipFile"":""" & Path.Combine(svc.Prog.Folder, "Config", "TestPlugLocal.zip") & """,""EXEFile"":""HSPI_TestPlugLocal.exe""}]}")
        svc.Prog.Http("/plugins.html", "action=download_updates")
        Dim shop As String = svc.Prog.Http("/shop.html")
        Assert.Contains("Test Plug", shop)
        Assert.Contains("D6 package", shop)
        svc.Prog.Http("/shop.html", "action=plug_install&plugid=TestPlug&version=1.2.0.0")
        Assert.Equal("installed D6", File.ReadAllText(Path.Combine(svc.Prog.Folder, "d6.txt")))
        ' the same zip named by a local path (not a URL) is copied from that path
        File.WriteAllBytes(Path.Combine(svc.Prog.Folder, "Config", "TestPlugLocal.zip"), zipBytes.ToArray())
        File.Delete(Path.Combine(svc.Prog.Folder, "d6.txt"))
        svc.Prog.Http("/shop.html", "action=plug_install&plugid=TestPlugLocal&version=1.2.0.0")
        Assert.Equal("installed D6", File.ReadAllText(Path.Combine(svc.Prog.Folder, "d6.txt")))
    End Sub

    ''' <summary>An event with an email trigger and a send-email action, made on the event page. Mail already in the
    ''' POP server at start is only taken in (its recipient read back); a new one from the sender fires the event, whose mail reaches the SMTP server.
    ''' The action's attachment is named relative to the program's folder.</summary>
    <Fact>
    Public Sub NewMailFiresEventThatSendsMail()
        File.WriteAllText(Path.Combine(svc.Prog.Folder, "d5.txt"), "D5 attachment")
        Using client = Connect(Of IHSApplication)()
            Dim ev As Integer = client.ServiceProxy.NewEventEx("D5Mail", "D5", "")
            Dim f As String = "&ref=" & ev & "&index=0&groupindex=0"
            svc.Prog.Http("/event.html", "action=select_trigger&value=18&actcond=false" & f)
            svc.Prog.Http("/event.html", "action=edit_if&actcond=false&email_from=alice@example.com&email_subject=Lights%20on" & f)
            svc.Prog.Http("/event.html", "action=select_action&value=7" & f)
            svc.Prog.Http("/event.html", "action=edit_then&email_to=bob@example.com&email_subject=D5%20reply&email_body=Lights%20are%20on&email_attachment=/d5.txt" & f)
            RunningProgram.WaitFor(Function() client.ServiceProxy.MailMsgCount() = 1, 30)
            Assert.Equal({"home@example.com", "Home"}, {client.ServiceProxy.MailTo(0), client.ServiceProxy.MailToDisplay(0).Trim(" "c, """"c)})
        End Using
        Assert.Empty(svc.SmtpMessages)

        SyncLock svc.PopMessages
            svc.PopMessages.Add(svc.PopMessages(0).Replace("d5-1@", "d5-2@"))
        End SyncLock
        RunningProgram.WaitFor(Function() svc.SmtpMessages.Count > 0, 150)
        Dim msg As String = svc.SmtpMessages.Single()
        Assert.Contains("Subject: D5 reply", msg)
        Assert.Contains("bob@example.com", msg)
        Assert.Contains("Lights are on", msg)
        Assert.Contains("d5.txt", msg)
    End Sub

    ''' <summary>The program's own update check reads the control file from the URL in the settings.</summary>
    <Fact>
    Public Sub ProgramUpdateIsFound()
        ' a newer version without its file: reported, and no notification is added
        svc.Files("hs4update.txt") = Text.Encoding.ASCII.GetBytes("[VALBEDEX]" & vbCrLf & "Version=99.0.0.0" & vbCrLf)
        Assert.Contains("""Response"":""99.0.0.0""", svc.Prog.Http("/json?request=checkversion"))
    End Sub

End Class
