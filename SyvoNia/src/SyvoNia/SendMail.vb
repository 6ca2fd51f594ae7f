Imports System.Net.Mail
Imports System.Threading

Namespace SyvoNia
''' <summary>
''' Outgoing mail queue. aq adds a message; gSendMailThread sends the queue in order by SMTP to
''' the server named in the settings (gSMTPServer, gSMTPPortNumber, gSMTPUserName,
''' gSMTPPassword, gSMTPDomain, gSMTPUseSSL/gSMTPUseTLS), or through Gmail when gEmailUseGmail.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Friend Class SendMail

    Public gSendMailThread As Thread
    Private MailQueue As New Queue
    Private MailSignal As New AutoResetEvent(False)

    Private Class MailItem
        Public mTo As String
        Public mFrom As String
        Public mSubject As String
        Public mMessage As String
        Public mCC As String
        Public mBCC As String
        Public mAttach As String
    End Class

    Public Sub New()
        gSendMailThread = New Thread(AddressOf SendThread)
        gSendMailThread.Name = "SendMail"
        gSendMailThread.IsBackground = True
        gSendMailThread.Start()
    End Sub

    'add a message to the send queue
    Public Sub aq(ByVal mTo As String, ByVal mFrom As String, ByVal mSubject As String, ByVal mMessage As String, Optional ByVal mCC As String = "", Optional ByVal mBCC As String = "", Optional ByVal mAttach As String = "")
        Dim m As New MailItem
        m.mTo = If(mTo, "")
        m.mFrom = If(mFrom, "")
        m.mSubject = If(mSubject, "")
        m.mMessage = If(mMessage, "")
        m.mCC = If(mCC, "")
        m.mBCC = If(mBCC, "")
        m.mAttach = If(mAttach, "")
        SyncLock MailQueue.SyncRoot
            MailQueue.Enqueue(m)
        End SyncLock
        MailSignal.Set()
    End Sub

    Private Sub SendThread()
        Do
            MailSignal.WaitOne()
            Do
                Dim m As MailItem = Nothing
                SyncLock MailQueue.SyncRoot
                    If MailQueue.Count > 0 Then m = MailQueue.Dequeue()
                End SyncLock
                If m Is Nothing Then Exit Do
                Try
                    Send(m)
                Catch ex As ThreadAbortException
                    Exit Sub
                Catch ex As Exception
                    WriteMon("Error", "Unable to send email to " & m.mTo & ": " & ex.Message)
                End Try
            Loop
        Loop
    End Sub

    Private Sub Send(ByVal m As MailItem)
        Dim server As String = gSMTPServer
        Dim port As Integer = gSMTPPortNumber
        Dim user As String = gSMTPUserName
        Dim pass As String = gSMTPPassword
        Dim domain As String = gSMTPDomain
        Dim ssl As Boolean = gSMTPUseSSL Or gSMTPUseTLS
        If gEmailUseGmail Then
            server = "smtp.gmail.com"
            port = 587
            ssl = True
            user = IIf(gGmailUser.Contains("@"), gGmailUser, gGmailUser & "@gmail.com")
            pass = gGmailPass
            domain = ""
        End If
        Dim sFrom As String = m.mFrom.Trim
        If sFrom = "" Then sFrom = gSMTPFrom.Trim
        If sFrom = "" And gEmailUseGmail Then sFrom = user
        If String.IsNullOrEmpty(server) OrElse server.Trim = "" Then
            WriteMon("Error", "Unable to send email, no SMTP server is set.")
            Exit Sub
        End If
        If m.mTo.Trim = "" Then
            WriteMon("Error", "Unable to send email, no recipient given.")
            Exit Sub
        End If

        Using msg As New MailMessage
            msg.From = New MailAddress(sFrom)
            AddAddresses(msg.To, m.mTo)
            AddAddresses(msg.CC, m.mCC)
            AddAddresses(msg.Bcc, m.mBCC)
            msg.Subject = m.mSubject
            msg.Body = m.mMessage
            If m.mAttach.Trim <> "" Then
                ' An event's attachment may be stored relative to the program folder.
                If Not IO.File.Exists(m.mAttach.Trim) AndAlso IO.File.Exists(Scheduler.Global_Vars2.gExePath & m.mAttach.Trim) Then m.mAttach = Scheduler.Global_Vars2.gExePath & m.mAttach.Trim
                If IO.File.Exists(m.mAttach.Trim) Then
                    msg.Attachments.Add(New Attachment(m.mAttach.Trim))
                Else
                    WriteMon("Warning", "Email attachment not found, sending without it: " & m.mAttach)
                End If
            End If
            Using smtp As New SmtpClient(server.Trim, port)
                smtp.EnableSsl = ssl
                If user.Trim <> "" Then smtp.Credentials = New Net.NetworkCredential(user.Trim, pass, domain)
                smtp.Send(msg)
            End Using
        End Using
        WriteMon("Info", "Email sent to " & m.mTo & " subject: " & m.mSubject)
    End Sub

    ' addresses may be separated by ; or ,
    Private Sub AddAddresses(ByVal col As MailAddressCollection, ByVal list As String)
        For Each a As String In list.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            If a.Trim <> "" Then col.Add(a.Trim)
        Next
    End Sub

End Class
End Namespace
