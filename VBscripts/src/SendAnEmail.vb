' Sends a plain-text email through Gmail's SMTP server. Main accepts a "~"-separated string of
' exactly three fields in the order subject~recipient~body and passes them to EmailIt in reverse
' order. EmailIt returns an empty string on success or an error message, and Main logs that
' message when it is not empty.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Scheduler
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Net

Public Class SendAnEmail
    Public Sub Main(pParms As String)
        ' Any input shorter than 5 characters is rejected before splitting.
        If pParms.Length < 5 Then
            hs.WriteLog("SendAnEmail", "Invalid Parms: " & pParms)
            Exit Sub
        End If

        Dim parts() As String = pParms.Split(Convert.ToChar("~"))
        ' Anything other than exactly three fields is rejected. So a "~" inside the body makes the
        ' message fail this check.
        If Not parts.Length = 3 Then
            hs.WriteLog("SendAnEmail", "Invalid Parms: " & pParms)
            Exit Sub
        End If

        Dim rc = EmailIt(parts(2), parts(1), parts(0))  '' emailbody,emailto,emailsubj
        If rc <> "" Then hs.WriteLog("SendAnEmail", rc)

    End Sub

    Private Function EmailIt(ByVal EmailBody As String, ByVal EmailTo As String, ByVal EmailSubject As String) As String

        Dim msg As New MailMessage()
        msg.From = New MailAddress("notices@mail.example", "NOTICES")
        msg.To.Add(EmailTo)
        msg.Subject = EmailSubject
        msg.Body = EmailBody
        msg.IsBodyHtml = False
        msg.Priority = MailPriority.Normal
        Dim smtpClient As New SmtpClient()
        smtpClient.Credentials = New NetworkCredential("notices@mail.example", "<SMTP_PASSWORD>")
        ' Port 587 with EnableSsl makes SmtpClient upgrade the connection to TLS before sending.
        smtpClient.Port = 587
        smtpClient.Host = "smtp.gmail.com"
        smtpClient.EnableSsl = True

        Try
            smtpClient.Send(msg)
        Catch ex As Exception
            Return "Send Failed: " & ex.Message & ".  EmailSubject: " & EmailSubject
        Finally
            ' The Finally block also runs when the Catch returns its message, so both objects are
            ' disposed on every path through the Try.
            smtpClient.Dispose()
            msg.Dispose()
        End Try

        Return ""

    End Function

End Class
