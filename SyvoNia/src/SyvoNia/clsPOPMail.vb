Option Explicit On
Imports Scheduler
Imports BravoBexAPI
Imports Limilabs.Client.IMAP
Imports Limilabs.Client.POP3
Imports s = Scheduler.Trigger
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports Limilabs.Mail
Imports Limilabs.Client

Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Friend Class clsPOPMail
    'Polls the POP server for new messages
    'Loads all new messages into an array that is corresponds to
    'the gmlist.
    'Focuses on supporting the same email functions as the original version,
    'not fully documenting the Limilabs object library functions,
    'check out the web site for detailed objects classes and
    'properties to get more info:  http://www.limilabs.com/blog/net-mail-imap
    '
    'GetMessageText will strip off HTML tags if present


    Public SendBusy As Boolean
    Public lockobj As New Object
    ''' <summary>
    ''' Guards the shared imap and pop3 client fields. Every open, use and close of a server
    ''' connection happens inside this lock, so the poll thread and callers never share a live
    ''' client.
    ''' </summary>
    Private POPLock As New Object 'so only one thread (the check thread) can open the conn
    Public PopThread As System.Threading.Thread
    ''' <summary>
    ''' Key is "K" &amp; server UID and value is an eMailEntry. Getters pass an Integer, which
    ''' selects by insertion position (0-based), not by key.
    ''' </summary>
    Public gmlist As New Specialized.OrderedDictionary
    Private guindex As Integer


    Private Const NO_ERROR As Int32 = 0
    Private Const GEN_ERROR As Int32 = 1
    Private gConnected As Boolean 'an active connection to the email server has been made
    Private gRcvError As Integer

    Private gCurrentMess As Integer
    Private gMessCount As Integer
    Private gLastMessCount As Integer
    Private gActualSize As Integer
    Public gMailOK As Boolean
    Private gsdata As String = ""   'accumulates the data returned when triggered by this object
    Dim imap As Imap
    Dim pop3 As Pop3

    ''' <summary>
    ''' index is the 0-based position used by the getters. The server message is deleted by the
    ''' UID saved for that entry.
    ''' </summary>
    Sub MessageDelete(ByRef index As Integer)
        Try
            SyncLock POPLock
                Dim b As Boolean
                b = OpenConnection()  'connects to the email server
                Try
                    If b Then
                        If gEmailUseGmail Then
                            imap.SelectInbox()
                            imap.DeleteMessageByUID(gmlist(index).UID)
                        Else
                            pop3.DeleteMessageByUID(gmlist(index).UID)
                        End If
                    Else
                        WriteMon("Warning", "Unable to delete requested message from server")
                    End If
                Finally
                    ' Runs whether or not the open or the delete succeeded, so no login is left open
                    ' between polls.
                    CloseConnection()   'close the pop connection
                End Try
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Deleting email message: " & ex.Message)

        End Try

    End Sub

    'gets the email subject of the specified message (index)
    Function GetmessageSubject(ByRef index As Integer) As String
        Dim s As String = ""  'used to hold the header

        Try
            ' An index outside 0..Count-1 throws and is swallowed, so the caller gets "".
            s = CStr(gmlist(index).mSubject)
        Catch ex As Exception

        End Try

        Return s

    End Function

    Function GetMessageText(ByRef index As Integer) As String
        Dim msg As String = "" 'buffer to hold entire message
        Try
            SyncLock POPLock
                Dim res As Boolean
                res = OpenConnection() 'connects to the email server
                If res Then
                    Try
                        Dim mailtext As String
                        Dim due As IMail
                        If gEmailUseGmail Then
                            imap.SelectInbox()
                            ' Fetches by the UID saved at poll time, not by position, so the right
                            ' message comes back even if server numbering shifted since.
                            mailtext = System.Text.Encoding.Default.GetString(imap.GetMessageByUID(gmlist(index).UID))
                            due = New MailBuilder().CreateFromEml(mailtext)
                        Else
                            mailtext = System.Text.Encoding.Default.GetString(pop3.GetMessageByUID(gmlist(index).UID))
                            due = New MailBuilder().CreateFromEml(mailtext)
                        End If
                        ' HTML mail comes back as extracted plain text, so callers never see tags.
                        If due.IsHtml() Then
                            msg = due.GetTextFromHtml()
                        Else
                            msg = due.TextDataString
                        End If
                    Finally
                        CloseConnection()   'close the pop connection
                    End Try
                Else
                    msg = ""
                End If

            End SyncLock
        Catch ex As Exception
            ' On any failure the caller gets "".
            WriteMon("Error", "Getting email body: " & ex.Message)
        End Try
        GetMessageText = msg
    End Function

    Function GetMessageTo(ByRef index As Integer) As String
        Try
            Dim s As String = CStr(gmlist(index).mTo)
            'keep only the actual email address
            Return If(s.Contains("<"), Mid(s, InStr(s, "<") + 1, Len(s) - InStr(s, "<") - 1), s)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    'just the display portion of the recipient (i.e. name instead of address)
    Function GetMessageToDisplay(ByRef index As Integer) As String
        Try
            Return Split(CStr(gmlist(index).mTo), "<")(0)
        Catch ex As Exception
            Return ""
        End Try
    End Function


    'gets the email from header for the specified index
    Function GetMessageFrom(ByRef index As Integer) As String
        Dim s As String = "" 'used to hold the header

        Try
            s = CStr(gmlist(index).mFrom)
        Catch ex As Exception
            Return ""
        End Try
        'keep only the actual email address
        Dim startAddr As Integer = InStr(1, s, "<")
        If startAddr <> 0 Then
            s = Mid(s, startAddr + 1)
            s = Left(s, Len(s) - 1)
        End If

        Return s


    End Function
    'use this to get just the display portion of the message (i.e. name instead of address)
    Function GetMessageFromDisplay(ByRef index As Integer) As String
        Dim s As String = "" 'used to hold the header

        Try
            s = CStr(gmlist(index).mFrom)
            Dim startAddr As Integer = InStr(1, s, "<")
            If startAddr <> 0 Then s = Left(s, startAddr - 1)
        Catch ex As Exception

        End Try

        Return s

    End Function

    'gets the email date of the specified message (index)
    Function GetMessageDate(ByRef index As Integer) As String
        Dim s As String = "" 'used to hold the header

        Try
            s = CStr(gmlist(index).mdate)

        Catch ex As Exception

        End Try

        Return s

    End Function

    'gets the number of emails in the inbox
    Function GetMessageCount() As Integer
        Return gmlist.Count

    End Function

    'start checking the email (POP3)
    Sub InitPOPClient()

        Try
            ' Stops any earlier poll thread, waiting up to 5 seconds, so only one polling loop
            ' runs.
            If (Not PopThread Is Nothing) Then
                PopThread.Abort()
                PopThread.Join(5000)
            End If

            If gPOPCheckForMail Then
                WriteMon("Startup", "Initializing email, will check server for new email")

                Try
                    ' OpenConnection replaces this client on every connect.
                    pop3 = New Pop3
                Catch ex As Exception
                    WriteMon("Error", "Initializing email system: " & ex.Message)
                    Exit Sub
                End Try
                PopThread = New Threading.Thread(AddressOf CheckMailThread)

                PopThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_E-Mail Polling"
                PopThread.Start()

            End If

        Catch ex As Exception
            WriteMon("Error", "Initializing email: " & ex.Message)
        End Try

    End Sub

    'turn off check for mail
    Sub ShutdownPOPClient()
        ' Only clears the flag. The thread keeps waiting and skips checks until the flag is set
        ' again; it ends only on gInShutDown.
        gPOPCheckForMail = False

    End Sub

    'this should be a separate thread, every x seconds this will run to check for email
    Sub CheckMailThread()

        Dim mi As Integer
        Dim due As IMail = Nothing
        Dim UIDList As List(Of Long) = Nothing
        Dim ServerList As List(Of String) = Nothing
        Dim UID As String = ""
        Dim eMail As eMailEntry
        Dim er As System.Threading.AutoResetEvent
        Dim firsttime As Boolean = True
        Dim polled As Boolean = False
        er = New System.Threading.AutoResetEvent(False)
        If gEmailUseGmail Then
            WriteMon("email", "Start checking server for email using Gmail")
        Else
            WriteMon("email", "Start checking server for email using POP")
        End If
        fDEBUG_TRACE("Enter CheckMail")
        Do

            Try
                Try
                    fDEBUG_EMAIL("Checking eMail...")
                    ' This is the only way out of the outer loop.
                    If gInShutDown Then Exit Sub
                    'If in catch up don't check for any commands

                    If gPOPCheckForMail AndAlso Not gCatchingUp Then
                        gRcvError = NO_ERROR

                        gsdata = ""
                        SyncLock POPLock

                            Dim b As Boolean = OpenConnection()  'connects to the email server

                            If b Then
                                Try
                                    If gEmailUseGmail Then
                                        ' EXAMINE opens the inbox read-only, so polling changes no server
                                        ' flags.
                                        imap.ExamineInbox()
                                        UIDList = imap.SearchFlag(Flag.All)
                                        gMessCount = UIDList.Count
                                    Else
                                        ServerList = pop3.GetAll()
                                        gMessCount = ServerList.Count
                                    End If

                                    If firsttime Then
                                        WriteMon("email", "Initializing email, found " & gMessCount.ToString & " messages")
                                    Else
                                        fDEBUG_EMAIL("Found messages, count: " & gMessCount.ToString)
                                    End If

                                    ' An empty server mailbox clears the in-memory list. Otherwise entries
                                    ' stay even after their messages are gone from the server.
                                    If gMessCount = 0 Then gmlist = New System.Collections.Specialized.OrderedDictionary

                                    gLastMessCount = gMessCount

                                    If gMessCount > 0 Then
                                        ' Continues from the current count, so each new entry's mIndex
                                        ' equals its position in gmlist.
                                        Dim ei As Integer = gmlist.Count  'eMail entry index
                                        'Add entries to our in-ram message list based on what's in the server queue
                                        'First see if another has arrived
                                        For m = 1 To gMessCount
                                            'only process new messages, after leaving non-deleted, unhandled,
                                            'previously collected messages from the last polling in the
                                            'inbox of the server. e.g. only collect the new messages arrived.
                                            Try
                                                UID = Nothing
                                                If gEmailUseGmail Then
                                                    If UIDList Is Nothing Then Continue For
                                                    If m > UIDList.Count Then Continue For
                                                    Try
                                                        UID = UIDList(m - 1).ToString
                                                    Catch ex As Exception
                                                        UID = Nothing
                                                    End Try
                                                Else 'POP
                                                    If ServerList Is Nothing Then Continue For
                                                    If m > ServerList.Count Then Continue For
                                                    Try
                                                        UID = ServerList(m - 1)
                                                    Catch ex As Exception
                                                        UID = Nothing
                                                    End Try
                                                End If

                                                If UID Is Nothing Then Continue For
                                                If String.IsNullOrEmpty(UID.Trim()) Then Continue For
                                                ' Only UIDs not already held are downloaded. Keys carry a
                                                ' "K" prefix, so any lookup must add it too.
                                                If Not gmlist.Contains("K" & UID.Trim()) Then
                                                    If gEmailUseGmail Then
                                                        due = New MailBuilder().CreateFromEml(imap.GetMessageByUID(UID))
                                                    Else
                                                        'Limilabs update:
                                                        ' GetHeaderByNumber triggers a full message download.
                                                        ' This was needed with the old Limilabs version, but not now.
                                                        Dim temp = System.Text.Encoding.Default.GetString(pop3.GetHeadersByNumber(m))
                                                        ' POP UIDs come from GetAll, and the message is
                                                        ' fetched by that UID.
                                                        due = New MailBuilder().CreateFromEml(pop3.GetMessageByUID(UID))
                                                    End If

                                                    If due Is Nothing Then
                                                        WriteMon("Warning", "Could not parse POP message " & m.ToString)
                                                        Continue For
                                                    End If
                                                    eMail = New eMailEntry

                                                    Try
                                                        eMail.mFrom = JoinMailboxes(due.From())
                                                    Catch ex As Exception
                                                        eMail.mFrom = "Error extracting FROM address: " & ex.Message
                                                    End Try
                                                    ' The date is kept as text in the current culture's
                                                    ' format.
                                                    eMail.mDate = due.Date.ToString()
                                                    eMail.mSubject = due.Subject
                                                    eMail.id = due.MessageID
                                                    eMail.mIndex = ei
                                                    eMail.server_index = m
                                                    eMail.UID = UID


                                                    ' mBody is always plain text: HTML is converted, and
                                                    ' non-HTML mail falls back to text from HTML when it
                                                    ' has no text part.
                                                    If due.IsHtml() Then
                                                        eMail.mBody = due.GetTextFromHtml()
                                                        eMail.mBodyHTML = due.HtmlData.Text
                                                    Else
                                                        If Not due.TextData Is Nothing AndAlso Not due.TextData.Text Is Nothing Then
                                                            eMail.mBody = due.TextData.Text
                                                        Else
                                                            eMail.mBody = due.GetTextFromHtml()
                                                        End If
                                                        If Not due.HtmlData Is Nothing Then
                                                            eMail.mBodyHTML = due.HtmlData.Text
                                                        End If
                                                    End If
                                                    fDEBUG_EMAIL("Found new message: " & eMail.mBody)
                                                    Try
                                                        ' Only the first To recipient is kept. With no
                                                        ' recipients, mTo gets the error text.
                                                        eMail.mTo = due.To(0).Render()
                                                    Catch ex As Exception
                                                        eMail.mTo = "Error extracting TO address: " & ex.Message
                                                    End Try
                                                    Try
                                                        ' A duplicate key throws, the entry is dropped and
                                                        ' ei is not advanced, so mIndex stays aligned with
                                                        ' positions.
                                                        gmlist.Add("K" & UID, eMail)
                                                        ei += 1
                                                    Catch ex As Exception
                                                        eMail = Nothing
                                                    End Try
                                                End If
                                            Catch ex As Exception
                                                ' A failure on one message is logged and the loop goes on
                                                ' with the next.
                                                WriteMon("Error", "Getting POP message header, count: " & gMessCount.ToString & " Index: " & m.ToString & " :" & ex.Message)
                                            End Try
                                        Next m
                                    End If
                                    polled = True
                                Finally
                                    CloseConnection()   'close the pop connection
                                End Try
                            End If
                        End SyncLock
                        'On the first pass only mark all messages as handled,
                        'so only NEW email is processed internally.
                        If firsttime Then
                            For mi = 0 To gmlist.Count - 1
                                eMail = gmlist(mi)
                                If eMail IsNot Nothing Then eMail.handled = True
                            Next
                        Else
                            For mi = 0 To gmlist.Count - 1
                                eMail = gmlist(mi)
                                ' The flag is set before HandlePOP, so a message triggers at most once
                                ' even if the trigger throws. Any entries after it wait for the next
                                ' pass.
                                If eMail IsNot Nothing AndAlso Not eMail.handled Then
                                    eMail.handled = True
                                    fDEBUG_EMAIL("Triggering, message not handled, triggering index " & CStr(mi) & " id=" & gmlist(mi).mindex & " Subject=" & gmlist(mi).mSubject)
                                    Trigger.HandlePOP(eMail)

                                End If


                            Next
                        End If
                    End If
                    ' Cleared once a pass has listed the server mailbox. Mail first collected on a
                    ' later pass does fire triggers.
                    If polled Then firsttime = False
                Catch ex As Exception
                    WriteMon("Error", "Checking email: " & ex.Message)
                End Try

                Dim starttime As DateTime = Now

                ' Waits in one-second steps until gPOPCheckTime minutes have passed. With
                ' gPOPCheckTime of 0 or less it waits one step. Shutdown ends the thread.
                While (True)
                    ' er is never signalled, so this acts as a one-second sleep.
                    er.WaitOne(1000)
                    Application.DoEvents()
                    If gInShutDown Then Exit Sub

                    If (gPOPCheckTime > 0) Then
                        If (Now.Subtract(starttime).TotalMinutes >= gPOPCheckTime) Then
                            Exit While
                        End If
                    Else
                        Exit While
                    End If
                End While
            Catch ex As Exception

            End Try
        Loop

    End Sub


    Private Function JoinMailboxes(mailboxes As IList(Of Limilabs.Mail.Headers.MailBox)) As String
        Dim delimiter = ","
        ' Each mailbox becomes "Name <Address>", joined by ",". Two senders give "A <a@x>,B
        ' <b@y>". GetMessageFrom depends on this format.
        Return String.Join(delimiter, New List(Of Limilabs.Mail.Headers.MailBox)(mailboxes).ConvertAll(Of String)(Function(x) String.Format("{0} <{1}>", x.Name, x.Address)).ToArray())
    End Function

    ''' <summary>
    ''' Groups render as "Name: members;, " with their members expanded recursively. Every entry
    ''' ends with ", ".
    ''' </summary>
    Private Function JoinAddresses(addresses As IList(Of Limilabs.Mail.Headers.MailAddress)) As String
        Dim result = New StringBuilder()
        For Each address In addresses
            If TypeOf address Is Limilabs.Mail.Headers.MailGroup Then
                Dim group As Limilabs.Mail.Headers.MailGroup = CType(address, Limilabs.Mail.Headers.MailGroup)
                result.AppendFormat("{0}: {1};, ", group.Name, JoinAddresses(group.Addresses))
            End If

            If TypeOf address Is Limilabs.Mail.Headers.MailBox Then
                Dim box As Limilabs.Mail.Headers.MailBox = CType(address, Limilabs.Mail.Headers.MailBox)
                result.AppendFormat("{0} <{1}>, ", box.Name, box.Address)
            End If
        Next

        Return result.ToString()
    End Function

    'disconnect from the server
    '(this must be called after each connect to release the connection)
    Private Sub CloseConnection()
        Try
            If gEmailUseGmail Then
                imap.Close()
                imap = Nothing
            Else
                pop3.Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

    'connect to the email server (POP3)
    'login to the server
    'this should be called before checking the mail
    Private Function OpenConnection() As Boolean

        Dim hostname As String
        Dim port As Integer


        hostname = gPOPServer
        ' 110 is the standard POP3 port. With 110 the connect calls below use the library's
        ' default port.
        port = 110 'default port


        ' Gmail uses a fixed host, so only POP needs gPOPServer.
        If gEmailUseGmail = False AndAlso StringIsNullOrEmpty(gPOPServer) Then
            WriteMon("Error", "Cannot connect to POP or Imap email server, no host was specified in setup.")
            Return False
        End If

        Try

            If Not gEmailUseGmail Then
                ' "host:995" overrides gPOPPort, giving host "host" and port 995. If the port part
                ' fails to parse, the full string stays as the host with port 110.
                If gPOPServer.Contains(":") Then
                    Try
                        Dim parts() As String = Split(gPOPServer, ":")
                        port = Convert.ToInt32(parts(1))
                        hostname = parts(0)
                    Catch
                    End Try
                Else
                    If gPOPPort > 0 Then
                        port = gPOPPort
                    End If
                End If

            End If  ' using gmail there is no option of other ports.

            ' new POP3 client
            If gEmailUseGmail Then
                Try
                    imap = New Imap
                    imap.ConnectSSL("imap.gmail.com", 993)
                    ' A user name without "@" gets "@gmail.com" appended.
                    imap.Login(IIf(gGmailUser.Contains("@"), gGmailUser, gGmailUser & "@gmail.com"), gGmailPass)
                Catch ex As Exception
                    WriteMon("Error", "Unable to log into Gmail server: " & ex.Message)
                    If Not ex.InnerException Is Nothing Then
                        WriteMon("Error", "Unable to log into Gmail server, more info: " & ex.Message & ":Inner Exception: " & ex.InnerException.ToString)
                    End If

                    CloseConnection()
                    Return False
                End Try


            Else
                pop3 = New Pop3
                ' Each connect is tried twice, with a fresh client the second time. A second
                ' failure is only logged; the Login below then throws and the function returns
                ' False.
                If port <> 110 Then
                    Try
                        If gPOPUseSSL = True Then
                            pop3.ConnectSSL(hostname, port)
                        Else
                            pop3.Connect(hostname, port)
                        End If
                    Catch exx As Exception
                        Try
                            pop3 = New Pop3
                            If gPOPUseSSL = True Then
                                pop3.ConnectSSL(hostname, port)
                            Else
                                pop3.Connect(hostname, port)
                            End If
                        Catch exxx As Exception
                            WriteMon("Error", "Unable to connect to POP server(2) " & gPOPServer & " Error: " & exxx.Message)
                        End Try

                    End Try

                Else

                    Try
                        If gPOPUseSSL = True Then
                            pop3.ConnectSSL(hostname)
                        Else
                            pop3.Connect(hostname)
                        End If
                    Catch ex As Exception
                        Try
                            pop3 = New Pop3
                            If gPOPUseSSL = True Then
                                pop3.ConnectSSL(hostname)
                            Else
                                pop3.Connect(hostname)
                            End If
                        Catch exx As Exception
                            WriteMon("Error", "Unable to connect to POP server(3) " & gPOPServer & " Error: " & exx.Message)
                        End Try

                    End Try

                End If
            End If

            ' A failed POP login lands in the Catch below and returns False.
            If Not gEmailUseGmail Then pop3.Login(gPOPUsername, gPOPPassword)

        Catch ex As Exception

            WriteMon("Error", "Unable to connect to email server(1) " & gPOPServer & " Error: " & ex.Message)
            CloseConnection()

            Return False

        End Try


        Return True
    End Function

End Class

End Namespace
