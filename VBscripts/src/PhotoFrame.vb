Imports HomeSeerAPI
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports OpenPop.Mime.Header
Imports HomeSeer
Imports HomeSeer.PluginSdk.Logging

Public Class PhotoFrame

    Public Sub Main(ByVal Parms As Object)
        Dim Subject As String
        Dim Sender As String
        Dim MyPW As String
        ' The expected token is "PW" plus the first and last letters of the current month's name,
        ' upper-cased, so it changes every month.
        MyPW = "PW" & (Left(MonthName(Now.Month, False), 1) & Right(MonthName(Now.Month, False), 1)).ToUpper

        Dim FilePath As String
        FilePath = "c:\inetpub\HA\HS\Photos\PhotoFrame\"
        FilePath = "d:\Files\PhotoFrame\"
        Dim SavePath As String
        SavePath = "c:\inetpub\HA\HS\Photos\PhotoFrameSave\"
        SavePath = "d:\Files\PhotoFrameSave\"


        Dim FullFileName As String
        Dim client As New Pop3Client()
        Try
            client.Connect("pop.gmail.com", 995, True)
            client.Authenticate("frame.inbox@example.com", "YOUR_MAIL_APP_PASSWORD")

            Dim count As Integer = client.GetMessageCount()

            ' With no messages the client is closed and the method returns before anything is
            ' logged or the tablet is notified.
            If count < 1 Then
                If client.Connected = True Then
                    client.Dispose()
                End If
                Exit Sub
            End If

            valbedex.WriteLog(ELogType.Info, "Found " & count.ToString & " emails", "PhotoFrame")
            ' POP3 message numbers start at 1, so the loop runs from 1 to count inclusive.
            For i As Integer = 1 To count
                Dim message As OpenPop.Mime.Message = client.GetMessage(i, Nothing)
                ' A missing subject becomes an empty string so the upper-case checks cannot fail
                ' on Nothing; the push notification goes out for every message, authorized or not.
                Subject = If(message.Headers.Subject, "")
                Sender = message.Headers.From.Address

                hs.RunScriptFunc("Pushit.vb", "Main", "SAM|PhotoFrame|Email Received from " & Sender, False, True)

                ' The subject is upper-cased before the match, so the token may arrive in any
                ' case; a failed match emails the sender and skips the message.
                If Subject.ToUpper.Contains(MyPW) = False Then
                    valbedex.WriteLog(ELogType.Error, "Email Not Authorized", "PhotoFrame")
                    hs.RunScriptFunc("SendAnEmail.vb", "Main", "PhotoFrame Email Failed~" & Sender & "~*** Could Not Authenticate Sender ***", False, True)
                    Continue For
                End If

                ' CLEAR or DELETE first moves every top-level .jpg from FilePath to SavePath,
                ' overwriting same-named saves, then still stores this message's attachments; any
                ' exception here closes the client and ends the run, leaving later messages
                ' unread.
                If Subject.ToUpper.Contains("CLEAR") Or Subject.ToUpper.Contains("DELETE") Then
                    Dim BaseFileName As String
                    valbedex.WriteLog(ELogType.Info, "Clearing Existing Photos", "PhotoFrame")
                    Try
                        For Each foundFile As String In My.Computer.FileSystem.GetFiles(FilePath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.jpg")
                            BaseFileName = System.IO.Path.GetFileName(foundFile)
                            My.Computer.FileSystem.CopyFile(FilePath & BaseFileName, SavePath & BaseFileName, True)
                            Kill(FilePath & BaseFileName)
                        Next foundFile
                    Catch ex As Exception
                        valbedex.WriteLog(ELogType.Error, "Exception Copying/Deleting Files: " & ex.Message, "PhotoFrame")
                        If client.Connected = True Then
                            client.Dispose()
                        End If
                        Exit Sub
                    End Try
                End If

                Dim attachments As List(Of MessagePart) = message.FindAllAttachments

                If attachments.Count < 1 Then
                    valbedex.WriteLog(ELogType.Warning, "Email skipped, no attachments", "PhotoFrame")
                    Continue For
                Else
                    valbedex.WriteLog(ELogType.Info, attachments.Count.ToString & " attachments found", "PhotoFrame")
                End If

                For Each attachment As MessagePart In attachments
                    ' GetFileName drops any folder part of the attachment name, and the check
                    ' below also requires the resolved path to sit directly in FilePath, ignoring
                    ' case; anything else is skipped.
                    FullFileName = FilePath & System.IO.Path.GetFileName(attachment.FileName)
                    If Not String.Equals(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(FullFileName)), System.IO.Path.GetFullPath(FilePath).TrimEnd(System.IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                        valbedex.WriteLog(ELogType.Warning, "Attachment skipped, invalid file name: " & attachment.FileName, "PhotoFrame")
                        Continue For
                    End If
                    valbedex.WriteLog(ELogType.Info, "Saving File: " & FullFileName, "PhotoFrame")
                    ' FileMode.Create overwrites an existing file of the same name, so a re-sent
                    ' photo replaces the earlier copy.
                    Dim FileStream As New System.IO.FileStream(FullFileName, System.IO.FileMode.Create)
                    Dim BinaryWriter As New System.IO.BinaryWriter(FileStream)
                    BinaryWriter.Write(attachment.Body)
                    BinaryWriter.Close()
                    FileStream.Dispose()
                Next attachment
            Next i
            If client.Connected = True Then
                client.Dispose()
            End If
            ' count is always above 0 here because the empty case returned earlier, so the tablet
            ' is notified after every run that found mail, even if all were rejected.
            If count > 0 Then
                hs.RunScriptFunc("HttpToTablet.vb", "Main", "PhotoFrameMessage", False, True)
            End If
        Finally
            client.Dispose()
        End Try
    End Sub


End Class
