' Handles the non-device commands an HSTouch client sends to the server: listing connected
' clients, logging in with plain or AES-encrypted credentials, switching debug output, reporting
' the web server addresses, fetching RSS data and downloading files. Each handler reads its
' request text from Command_Data.parms and answers through Command_Args.sender.SendData. A reply
' is the request id, a pipe, the payload and a Chr(2) terminator, so the client can match replies
' to requests. Both login handlers follow the same rules: validate the pair with the host, refuse
' unknown or guest rights, then mark the connection authenticated and store the user on it. Most
' errors are caught locally and answered with a failure reply or written to a log.
Imports HomeSeerAPI
Imports System.IO
Imports HSCF.Communication
Imports Scheduler
Imports System.Text
Imports Newtonsoft.Json

Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer

    ''' <summary>
    ''' Replies with one record per live connection. Records are joined by vbCr and fields by
    ''' Chr(3), in the order name, IP, type number, version, platform number. Connections flagged
    ''' for removal or no longer connected are left out, and an empty table yields just the id, a
    ''' pipe and Chr(2).
    ''' </summary>
    Protected Sub OtherCommand_Clients(ByVal Command_Args As Command_Data)
        Try

            Dim sret As String = ""

            Dim dc As ClientConnection
            Dim de As DictionaryEntry

            ' The table stays locked for the whole walk so no connection can be added or removed
            ' while it is being enumerated.
            SyncLock ClientTable.SyncRoot
                For Each de In ClientTable
                    dc = de.Value
                    WriteDebug("FOUND" & dc.Name & ":" & dc.RemoteIPAddress.ToString)
                    If dc.ReadyToRemove = False And dc.Connected = True Then
                        WriteDebug(dc.Name & ":" & dc.RemoteIPAddress.ToString & " is connected, adding to the list")
                        ' Checking for an empty string keeps a vbCr separator from being placed
                        ' before the first record.
                        If sret = "" Then
                            sret = dc.Name & Chr(3) & dc.RemoteIPAddress.ToString & Chr(3) & CInt(dc.Client_Type) & Chr(3) & dc.Client_Version & Chr(3) & CInt(dc.Client_Platform)
                        Else
                            sret = sret & vbCr & dc.Name & Chr(3) & dc.RemoteIPAddress.ToString & Chr(3) & CInt(dc.Client_Type) & Chr(3) & dc.Client_Version & Chr(3) & CInt(dc.Client_Platform)
                        End If
                    Else
                        WriteDebug(dc.Name & ":" & dc.RemoteIPAddress.ToString & " is NOT connected, not adding to the list")
                    End If
                Next
            End SyncLock

            Command_Args.sender.SendData(Command_Args.id & "|" & sret & Chr(2))

        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon("HSTouch Server ERROR", "Exception in Clients line  : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Expects parms as "user::password" in clear text.
    ''' </summary>
    Protected Sub OtherCommand_Authenticate(ByVal Command_Args As Command_Data)
        WriteDebug("Got data from " & Command_Args.sender.Name & " : (AUTHENTICATION MESSAGE)")
        ' username :: password

        If Not Command_Args.parms.Contains("::") Then
            Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & Chr(2))
            Exit Sub
        End If

        Dim UPdata As String() = Split(Command_Args.parms, "::")

        Dim user As String = UPdata(0).Trim

        ' An exception from the host during validation counts as a failed login, so the client
        ' gets the same reply as for a wrong password.
        Dim authret As Boolean = False
        Try
            authret = SyvoNia.Global_Vars2.hsiface.WEBValidateUser(user, UPdata(1).Trim)
        Catch ex As Exception
            authret = False
        End Try

        If authret = False Then
            Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & Chr(2))
            Exit Sub
        End If

        ' -1 stands for "rights unknown". It is kept when the lookup throws, and it is refused
        ' below together with both guest levels.
        Dim URight As Util.UserRight = -1

        Try
            URight = Util.GetUserRight(user)

        Catch ex As Exception
            URight = -1
        End Try
        Dim rstring As String = "ok"
        If URight = -1 Or URight = Util.UserRight.User_Guest_Local Or URight = Util.UserRight.User_Guest Then
            Command_Args.sender.SendData(Command_Args.id & "|INVALID LEVEL" & Chr(2))
            Exit Sub
        End If


        ' The user and the flag are set only after every check has passed, so a refused attempt
        ' leaves the connection's earlier state untouched.
        Command_Args.sender.user = user
        Command_Args.sender.IsAuthenticated = True
        ' The reply repeats the id after "ok", so request id 17 produces "17|ok17" followed by
        ' Chr(2).
        Command_Args.sender.SendData(Command_Args.id & "|" & rstring & Command_Args.id & Chr(2))
        ' After a login from a platform other than iPhone or Android, every client is sent the
        ' server's current time as a TIMECHANGE broadcast.
        If Not Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone And Not Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android Then
            HST_Server.SendToClients("TIMECHANGE|" & Now.ToString & Chr(2))
        End If


    End Sub

    ''' <summary>
    ''' Follows the same flow as OtherCommand_Authenticate. The difference is that both halves of
    ''' "user::password" arrive Base64-encoded and AES-encrypted and are decrypted before
    ''' validation.
    ''' </summary>
    Protected Sub OtherCommand_AuthenticateENC(ByVal Command_Args As Command_Data)
        If Not Command_Args.parms.Contains("::") Then
            Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & Chr(2))
            Exit Sub
        End If

        Dim cdata As String() = Split(Command_Args.parms, "::")

        Dim decuser As Boolean = False

        Dim decusername As String = ""

        Try
            ' Each half is decrypted with its own AES instance built from the same passphrase. A
            ' decryption error lands in the catch and is treated as a refused login.
            Dim authData As New SyvoNia.AES("YOUR_AES_PASSPHRASE")
            decusername = authData.DecryptFromBase64(cdata(0))

            Dim authData2 As New SyvoNia.AES("YOUR_AES_PASSPHRASE")
            Dim decpass As String = authData2.DecryptFromBase64(cdata(1))

            WriteDebug("Logging in user " & decusername)

            decuser = SyvoNia.Global_Vars2.hsiface.WEBValidateUser(decusername, decpass)

        Catch ex As Exception
            Console.WriteLine("Error with decryption: " & ex.Message & ex.StackTrace)
            decuser = False
        End Try

        If decuser = False Then
            ' The refusal is logged with whatever user name was decrypted, which is empty when
            ' decryption of the name itself failed.
            SyvoNia.Global_Utils.WriteMon("Error", "Client login refused, bad username/pass, username requested was: " & decusername, "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|Bad user/pass" & Chr(2))
            Exit Sub
        End If

        Dim URight As Util.UserRight = -1

        Try
            URight = Util.GetUserRight(decusername)
        Catch ex As Exception
            URight = -1
        End Try
        Dim rstring As String = "ok"
        If URight = -1 Or URight = Util.UserRight.User_Guest_Local Or URight = Util.UserRight.User_Guest Then
            Command_Args.sender.SendData(Command_Args.id & "|INVALID LEVEL" & Chr(2))
            Exit Sub
        End If

        Command_Args.sender.IsAuthenticated = True
        Command_Args.sender.user = decusername
        Command_Args.sender.SendData(Command_Args.id & "|" & rstring & Command_Args.id & Chr(2))
        If Not Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone And Not Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android Then
            HST_Server.SendToClients("TIMECHANGE|" & Now.ToString & Chr(2))
        End If

    End Sub

    ''' <summary>
    ''' parms must be convertible by CBool, for example "True" or "1". Anything else throws, is
    ''' written only to the debug log, and no reply is sent.
    ''' </summary>
    Protected Sub OtherCommand_DebugHost(ByVal Command_Args As Command_Data)
        Try
            SyvoNia.Global_Vars.gDebugHSTouch = CBool(Command_Args.parms)
            WriteDebug("Got DebugHost data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugHost line  : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the same global debug flag as OtherCommand_DebugHost and answers the same way.
    ''' </summary>
    Protected Sub OtherCommand_DebugComm(ByVal Command_Args As Command_Data)
        Try
            SyvoNia.Global_Vars.gDebugHSTouch = CBool(Command_Args.parms)
            WriteDebug("Got DebugComm data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
        Catch ex As Exception
            WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
        End Try
    End Sub

    Protected Sub OtherCommand_GetHSWebSite(ByVal Command_Args As Command_Data)
        Try

            Dim sRet As String
            sRet = "http://" & Mid(SyvoNia.Global_Vars2.hsiface.LANIP, 1, InStr(SyvoNia.Global_Vars2.hsiface.LANIP, "(") - 1).Trim & ":" & SyvoNia.Global_Vars2.hsiface.WebServerPort & Chr(6) & "http://" & Mid(SyvoNia.Global_Vars2.hsiface.WANIP, 1, InStr(SyvoNia.Global_Vars2.hsiface.WANIP, "(") - 1).Trim & ":" & SyvoNia.Global_Vars2.hsiface.WebServerPort

            Command_Args.sender.SendData(Command_Args.id & "|" & sRet & Chr(2))

        Catch ex As Exception

        End Try
    End Sub
    'RSSData
    Protected Sub OtherCommand_RSSData(ByVal Command_Args As Command_Data)
        ' Fields arrive separated by Chr(3). Category, feed name and count are required; the style
        ' and names fields are optional, and each is read in its own try so that its absence
        ' leaves an empty string. Fewer than three fields raise an index error, which is logged
        ' and answered with the current sRet.
        Dim RSSFeedCat As String = ""
        Dim RSSFeedName As String = ""
        Dim realvalue As String = ""
        Dim RSSCount As String = ""
        Dim RSSCSS As String = ""
        Dim RSSNames As String = ""

        Try
            Try
                Command_Args.dataArray = Split(Command_Args.parms, Chr(3))
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try
            RSSFeedCat = Command_Args.dataArray(0).Trim
            RSSFeedName = Command_Args.dataArray(1).Trim
            RSSCount = Command_Args.dataArray(2).Trim

            Try
                RSSCSS = Command_Args.dataArray(3).Trim
            Catch ex As Exception
            End Try
            Try
                RSSNames = Command_Args.dataArray(4).Trim
            Catch ex As Exception

            End Try

            ' An empty category skips the feed lookup and replies with whatever sRet already
            ' holds.
            If RSSFeedCat = "" Then
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                Exit Sub
            End If

            realvalue = GetRSSData(RSSFeedCat, RSSFeedName, RSSCount, RSSCSS, RSSNames)

            Command_Args.sender.SendData(Command_Args.id & "|" & realvalue & Chr(2))
        Catch ex As Exception

            SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error in RSSData: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try

    End Sub

    ''' <summary>
    ''' Serves a file from the application folder as Base64, placed after "FILE" in the reply. Only
    ''' the first pipe-separated field of parms is used as the path.
    ''' </summary>
    Protected Sub OtherCommand_GetFile(ByVal Command_Args As Command_Data)

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        Dim Fval As String = ""
        Try
            Fval = Command_Args.dataArray(0).Trim

            Dim appPath As String = SyvoNia.Global_Vars2.hsiface.GetAppPath()
            ' Both paths are resolved with GetFullPath, which collapses "..". A request like
            ' "../x.txt" therefore resolves above the folder, fails the prefix test and is
            ' answered with "NOTHING".
            Dim baseFull As String = Path.GetFullPath(appPath & "/")
            Fval = Path.GetFullPath(appPath & "/" & Fval.Replace("file://", ""))
            If Not Fval.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
                Throw New UnauthorizedAccessException("Requested file is outside the application folder.")
            End If

            WriteDebug("Requesting normal file: " & Fval)
        Catch ex As Exception
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
            Exit Sub
        End Try

        Try
            Dim bytes As Byte()
            ' The whole file is read into memory and sent as one message. A missing or unreadable
            ' file is logged and answered with "NOTHING".
            bytes = System.IO.File.ReadAllBytes(Fval)
            Command_Args.sender.SendData(Command_Args.id & "|FILE" & System.Convert.ToBase64String(bytes) & Chr(2))
        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon("Error", "File requested by client was not found: " & Fval, "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try

    End Sub

End Class
End Namespace
