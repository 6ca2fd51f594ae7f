' Answers touch-client requests for music player status and relays a few utility commands between
' connected clients. The music handlers split the pipe-delimited parms and resolve a player
' through GetMusicAPI. Each then builds a pipe-delimited reply in which every field is read inside
' its own Try, so one failing property becomes a placeholder instead of aborting the reply. The
' other commands either read an INI setting limited to relative paths, or look up another client
' by name in ClientTable while holding its SyncRoot lock and forward the request to it. Each
' message sent is prefixed with the request id and ends with Chr(2).
#Region "Imports"
Imports System.Net.Sockets
Imports System.IO
Imports System.IO.Compression
Imports Scheduler

#End Region

Namespace Scheduler.HSPI_HSTOUCH

    Partial Public Class HSTServer

#Region "Music Commands"

#Region "Music Status Functions"

        ''' <summary>
        ''' Replies with 19 pipe-separated fields in a fixed order: state, volume, position, track
        ''' or stream title, album, artist, art path, mute, shuffle, repeat, then the nine CT* track
        ''' details. The field count stays the same even when reads fail, so a client that parses by
        ''' position stays aligned; if only Volume throws, the second field is "-1".
        ''' </summary>
        Protected Sub MusicCommand_PlayerStatus(ByVal Command_Args As Command_Data)

            Dim sTemp As String
            Dim oTmp As Object
            Dim MusicAPI As clsMusicAPIHold = Nothing

            Try
                ' If splitting fails, dataArray is set to Nothing and handed to GetMusicAPI as is.
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            ' MusicAPI starts as Nothing and is checked right after this call, so GetMusicAPI is
            ' expected to fill it in when it can resolve a player.
            GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, MusicAPI)

            ' OrElse keeps MusicAPI.API from being read when MusicAPI itself is Nothing; either
            ' case answers "id|ERROR" and sends no status fields.
            If (MusicAPI Is Nothing) OrElse (MusicAPI.API Is Nothing) Then
                Command_Args.sender.SendData(Command_Args.id + "|ERROR" + Chr(2))
                Exit Sub
            End If

            ' sRet is reset because Command_Args is passed in from outside and may already hold
            ' text.
            Command_Args.sRet = ""
            Try
                ' Calling ToString on an enum yields its member name, not its number.
                Command_Args.sRet &= MusicAPI.API.PlayerState.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"


            Try
                Command_Args.sRet &= MusicAPI.API.Volume.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"

            Try
                Command_Args.sRet &= MusicAPI.API.PlayerPosition.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"


            'Get the current track
            sTemp = ""
            Try
                ' A track read that fails and one that returns Nothing are both turned into an
                ' empty string before the stream fallback below.
                sTemp = MusicAPI.API.CurrentTrack
            Catch ex As Exception
                sTemp = ""
            End Try

            ' Trim on Nothing would throw, so this guard must come before the blank test.
            If sTemp Is Nothing Then sTemp = ""

            'Check if this is a radio stream and get stream info
            If sTemp.Trim = "" Then
                'current track didnt return anything could now be a radio stream
                'trying to get Current stream title
                Try
                    ' The stream title is tried only when the track is empty or whitespace, so one
                    ' field carries either the track or the stream title.
                    sTemp = MusicAPI.API.CurrentStreamTitle
                Catch ex As Exception
                    sTemp = ""
                End Try

                If sTemp Is Nothing Then sTemp = ""
            End If

            Command_Args.sRet &= sTemp
            Command_Args.sRet &= "|"

            'Get the current Album Name
            sTemp = ""
            Try
                sTemp = MusicAPI.API.CurrentAlbum
            Catch ex As Exception
                sTemp = ""
            End Try

            If sTemp Is Nothing Then sTemp = ""

            Command_Args.sRet &= sTemp
            Command_Args.sRet &= "|"

            'Get the current track artist
            sTemp = ""
            Try
                sTemp = MusicAPI.API.CurrentArtist
            Catch ex As Exception
                sTemp = ""
            End Try

            If sTemp Is Nothing Then sTemp = ""

            Command_Args.sRet &= sTemp
            Command_Args.sRet &= "|"

            'Get the current album cover art fullpath
            'directly pass the file path of the artwork as provided by the music plugin

            sTemp = ""
            Try
                ' The path is sent exactly as the player returns it; no file access happens here.
                sTemp = MusicAPI.API.CurrentAlbumArtPath
                WriteDebug("In PlayerStatus, Artworkfile as returned from music plugin: " & sTemp)
            Catch ex As Exception
                sTemp = ""
            End Try

            If sTemp Is Nothing Then sTemp = ""

            Command_Args.sRet &= sTemp
            Command_Args.sRet &= "|"

            'Get MusicAPI.API.PlayerMute() -- returns mute_modes  (mute_modes.muted, mute_modes.unmuted)
            sTemp = ""
            Try
                Dim muteHSM As HomeSeerAPI.mute_modes
                muteHSM = MusicAPI.API.PlayerMute()
                sTemp = muteHSM.ToString()
            Catch ex As Exception
                ' A failed mute read yields "False" rather than "-1", so this field holds either a
                ' mute_modes name or "False".
                sTemp = "False"
            End Try

            If sTemp Is Nothing Then sTemp = "False"

            Command_Args.sRet &= sTemp
            Command_Args.sRet &= "|"

            'GET MusicAPI.API.Shuffle
            Try
                ' CInt sends shuffle and repeat as numbers rather than names; a failed conversion
                ' lands in the Catch and gives "-1".
                Command_Args.sRet &= CInt(MusicAPI.API.Shuffle).ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"

            'Get MusicAPI.API.Repeat
            Try
                Command_Args.sRet &= CInt(MusicAPI.API.Repeat).ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"

            ' oTmp is typed Object, so the CT* members below are late-bound and resolved only at
            ' run time; a player lacking one of them throws and that field falls back to its
            ' placeholder.
            oTmp = MusicAPI.API
            With oTmp
                Try
                    Command_Args.sRet &= .CTDuration.ToString
                Catch ex As Exception
                    Command_Args.sRet &= "-1"
                End Try
                Command_Args.sRet &= "|"

                Try
                    Command_Args.sRet &= .CTYear.ToString
                Catch ex As Exception
                    Command_Args.sRet &= "-1"
                End Try
                Command_Args.sRet &= "|"

                Try
                    Command_Args.sRet &= .CTRating.ToString
                Catch ex As Exception
                    Command_Args.sRet &= "-1"
                End Try
                Command_Args.sRet &= "|"

                Try
                    Command_Args.sRet &= .CTPLayedDate.ToString
                Catch ex As Exception
                    ' The fallback is a culture-formatted minimum date, not "-1", so a client must
                    ' treat that date as "unknown".
                    Command_Args.sRet &= Date.MinValue.ToString
                End Try
                Command_Args.sRet &= "|"

                Try
                    Command_Args.sRet &= .CTPlayedCount.ToString
                Catch ex As Exception
                    Command_Args.sRet &= "-1"
                End Try
                Command_Args.sRet &= "|"

                Try
                    Command_Args.sRet &= .CTSampleRate.ToString
                Catch ex As Exception
                    Command_Args.sRet &= "-1"
                End Try
                Command_Args.sRet &= "|"

                Try
                    Command_Args.sRet &= .CTBitRate.ToString
                Catch ex As Exception
                    Command_Args.sRet &= "-1"
                End Try
                Command_Args.sRet &= "|"

                sTemp = ""
                Try
                    sTemp = .CTComment.ToString
                Catch ex As Exception
                    sTemp = ""
                End Try
                If sTemp Is Nothing Then sTemp = ""
                ' For example, a comment "live|remix" is sent as "live/remix", keeping the field
                ' count at 19.
                If sTemp.Trim <> "" Then
                    'For some reason a track info marked with | character in the playcount creates issues with other data parsing after for us
                    'so were doing a replace for these info fields to convert the | to / so they dont mess up others later on.
                    sTemp = Replace(sTemp, "|", "/")
                End If
                Command_Args.sRet &= sTemp & "|"

                sTemp = ""
                Try
                    sTemp = .CTLyrics.ToString
                Catch ex As Exception
                    sTemp = ""
                End Try
                If sTemp Is Nothing Then sTemp = ""
                If sTemp.Trim <> "" Then
                    'For some reason a track info marked with | character in the playcount creates issues with other data parsing after for us
                    'so were doing a replace for these info fields to convert the | to / so they dont mess up others later on.
                    sTemp = Replace(sTemp, "|", "/")
                End If
                ' Lyrics are the last field and take no trailing separator.
                Command_Args.sRet &= sTemp
            End With

            Command_Args.sender.SendData(Command_Args.id + "|" + Command_Args.sRet + Chr(2))

        End Sub

        ''' <summary>
        ''' Uses the same lookup and error reply as MusicCommand_PlayerStatus but returns only the
        ''' duration and the comment, through late-bound calls on oTmp.
        ''' </summary>
        Protected Sub MusicCommand_XXXXXXXXXXXXXX(ByVal Command_Args As Command_Data)

            Dim oTmp As Object
            Dim sTemp As String
            Dim MusicAPI As clsMusicAPIHold = Nothing

            Try
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, MusicAPI)

            If (MusicAPI Is Nothing) OrElse (MusicAPI.API Is Nothing) Then
                Command_Args.sender.SendData(Command_Args.id + "|ERROR" + Chr(2))
                Exit Sub
            End If

            Command_Args.sRet = ""

            ' As in MusicCommand_PlayerStatus, calls on oTmp are resolved at run time and a
            ' missing member falls to its Catch.
            oTmp = MusicAPI.API

            sTemp = ""
            Try
                Command_Args.sRet &= oTmp.CTDuration.ToString
            Catch ex As Exception
                Command_Args.sRet &= "-1"
            End Try
            Command_Args.sRet &= "|"

            sTemp = ""
            Try
                sTemp = oTmp.CTComment.ToString
            Catch ex As Exception
                sTemp = ""
            End Try
            If sTemp Is Nothing Then sTemp = ""
            If sTemp.Trim <> "" Then
                'For some reason a track info marked with | character in the playcount creates issues with other data parsing after for us
                'so were doing a replace for these info fields to convert the | to / so they dont mess up others later on.
                sTemp = Replace(sTemp, "|", "/")
            End If
            Command_Args.sRet &= sTemp & "|"

            ' sTemp still holds the comment text already converted above, so this Replace changes
            ' nothing and that same text is appended as the final field.
            If sTemp.Trim <> "" Then
                'For some reason a track info marked with | character in the playcount creates issues with other data parsing after for us
                'so were doing a replace for these info fields to convert the | to / so they dont mess up others later on.
                sTemp = Replace(sTemp, "|", "/")
            End If
            Command_Args.sRet &= sTemp

            Command_Args.sender.SendData(Command_Args.id + "|" + Command_Args.sRet + Chr(2))

            Exit Sub

        End Sub

#End Region

#End Region

#Region "Other Commands"

        ''' <summary>
        ''' Reads fields 3, 4 and 5 of dataArray, which is not split here and must already be filled
        ''' in by the caller. A short array throws into the Catch, which only logs, so the client
        ''' then gets no reply at all.
        ''' </summary>
        Protected Sub OtherCommand_GetINISetting(ByVal Command_Args As Command_Data)
            Try
                Dim INIValue As String = ""
                Dim sSetting As String

                WriteDebug("Got GetINISetting request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
                WriteDebug("array 0:" & Command_Args.dataArray(3) & "->" & Command_Args.dataArray(4) & "->" & Command_Args.dataArray(5))

                'get ini file to read from 
                Dim IniFileToRead As String
                ' An empty file field falls back to settings.ini.
                If Command_Args.dataArray(5) = "" Then
                    IniFileToRead = "settings.ini"
                Else
                    IniFileToRead = Command_Args.dataArray(5)
                End If

                ' A rejected path is answered with an empty value, which the client cannot tell
                ' apart from a setting that is absent.
                If Not IsRelativeIniPath(IniFileToRead) Then
                    WriteDebug("GetINISetting request for file outside of settings folder ignored: " & IniFileToRead)
                    Command_Args.sender.SendData(Command_Args.id & "|" & INIValue & Chr(2))
                    Exit Sub
                End If

                'get the settings 
                sSetting = Command_Args.dataArray(4)
                'Registered client sends the location/lat here in other command so translate accordingly
                If sSetting = "longitude" Then sSetting = "gLongitude"
                ' These exact, case-sensitive names are renamed before lookup; any other name is
                ' passed through unchanged.
                If sSetting = "latitude" Then sSetting = "gLatitude"

                'get the value and send data back to the client
                INIValue = GetSettingWithFile("", Command_Args.dataArray(3), sSetting, "", IniFileToRead)

                ' The reply is "id|value" with no field count or status.
                Command_Args.sender.SendData(Command_Args.id & "|" & INIValue & Chr(2))

            Catch ex As Exception
                WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Accepts only relative names that cannot climb out of the folder. Nothing, any colon, or
        ''' a rooted path returns False, and so does any segment made up only of dots and spaces.
        ''' For example, "sub\my.ini" passes, while "..\my.ini", "C:my.ini" and "\my.ini" fail;
        ''' empty segments such as those in "a//b.ini" are allowed.
        ''' </summary>
        Private Shared Function IsRelativeIniPath(ByVal fileName As String) As Boolean
            If fileName Is Nothing Then Return False
            If fileName.Contains(":") OrElse Path.IsPathRooted(fileName) Then Return False
            For Each part As String In fileName.Split(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                If part.Length > 0 AndAlso part.Trim(" "c, "."c).Length = 0 Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Forwards the request to the first live client whose Name equals dataArray(3), then tells
        ''' the sender "id|ok" followed by the id again (id 7 gives "7|ok7"), or "id|error" followed
        ''' by the id when no client matches.
        ''' </summary>
        Protected Sub OtherCommand_LoadConfig(ByVal Command_Args As Command_Data)
            Try
                Dim targetClient As ClientConnection
                Dim x As DictionaryEntry

                WriteDebug("Got LoadConfig request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))

                'Find currently connected client matching "TargetName"
                SyncLock ClientTable.SyncRoot

                    Dim bClientFound As Boolean = False
                    ' The lock is held during the enumeration and the sends, since ClientTable
                    ' changing while it is enumerated would make the For Each throw.
                    For Each x In ClientTable

                        targetClient = CType(x.Value, ClientConnection)

                        ' And, not AndAlso, evaluates all three tests; the name comparison is
                        ' exact and case-sensitive, and entries marked ReadyToRemove or
                        ' disconnected are skipped.
                        If targetClient.ReadyToRemove = False And targetClient.Connected And targetClient.Name = Command_Args.dataArray(3) Then

                            'Send Message to targetted Client.  This will adjust what Client does next
                            bClientFound = True

                            Command_Args.dataArray(0) = ""
                            Command_Args.dataArray(1) = ""
                            ' Blanking the first two fields makes Join start with "||"; for
                            ' {"a","b","c","d"} it gives "||c|d", and Substring(2) below forwards
                            ' "c|d". The blanking changes dataArray itself.
                            Dim tData As String = Join(Command_Args.dataArray, "|")

                            'Send command
                            targetClient.SendData(tData.Substring(2) + Chr(2))

                            'Send back confirmation to other Command Sender
                            Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + Chr(2))

                            Exit For
                        End If

                    Next x

                    If bClientFound = False Then
                        Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
                    End If

                End SyncLock
            Catch ex As Exception
                WriteDebug("ERROR: Exception in DebugComm line  : " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Follows the same lookup and forwarding as OtherCommand_LoadConfig, but reports "error"
        ''' when the target's SendData returns False. Its Catch sends no reply.
        ''' </summary>
        Protected Sub OtherCommand_RestartClient(ByVal Command_Args As Command_Data)
            Try
                Dim targetClient As ClientConnection
                Dim x As DictionaryEntry

                'Find currently connected client matching "TargetName"
                SyncLock ClientTable.SyncRoot

                    Dim bClientFound As Boolean = False
                    For Each x In ClientTable

                        targetClient = CType(x.Value, ClientConnection)

                        ' Only the first matching client gets the restart request, because of the
                        ' Exit For below.
                        If targetClient.ReadyToRemove = False And targetClient.Connected And targetClient.Name = Command_Args.dataArray(3) Then

                            'Send Message to targetted Client.  This will adjust what Client does next
                            bClientFound = True

                            Command_Args.dataArray(0) = ""
                            Command_Args.dataArray(1) = ""
                            Dim tData As String = Join(Command_Args.dataArray, "|")
                            WriteDebug("Restarting client " & targetClient.Name)

                            'Send command
                            If targetClient.SendData(tData.Substring(2) + Chr(2)) = False Then
                                'error on connection?
                                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
                            Else
                                WriteDebug("Sending ok to client.")
                                Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + Chr(2))
                            End If


                            Exit For
                        End If

                    Next x

                    If bClientFound = False Then
                        Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
                    End If

                End SyncLock
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Sends "BROADCAST|field3|field4|" to the client named in dataArray(5), or to all live
        ''' clients when that field is "BROADCAST". The forwarded text starts with "BROADCAST" even
        ''' for a single named target.
        ''' </summary>
        Protected Sub OtherCommand_SendMessage(ByVal Command_Args As Command_Data)

            Try
                WriteDebug(Command_Args.dataArray(3))
                WriteDebug(Command_Args.dataArray(4))
                WriteDebug("Got SendMessage request data from " & Command_Args.sender.Name & " : " & Command_Args.dataArray(5))

                Dim targetClient As ClientConnection
                Dim x As DictionaryEntry
                Dim Command As String

                'Find currently connected client matching "TargetName"
                SyncLock ClientTable.SyncRoot

                    Dim bClientFound As Boolean = False
                    For Each x In ClientTable

                        targetClient = CType(x.Value, ClientConnection)

                        ' Or evaluates both comparisons; with a broadcast, any live, connected
                        ' client matches regardless of name.
                        If targetClient.ReadyToRemove = False And targetClient.Connected And (targetClient.Name = Command_Args.dataArray(5) Or Command_Args.dataArray(5) = "BROADCAST") Then

                            'Send Message to targetted Client.  This will adjust what Client does next
                            bClientFound = True

                            Command_Args.dataArray(0) = ""
                            Command_Args.dataArray(1) = ""

                            Command = "BROADCAST" & "|" & Command_Args.dataArray(3) & "|" & Command_Args.dataArray(4) & "|"
                            WriteDebug("Sending message to client...")

                            'Send command
                            If targetClient.SendData(Command + Chr(2)) = False Then
                                'error on connection?
                                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
                            Else
                                WriteDebug("Sending ok to client.")
                                ' The sender gets one ok or error per delivery, so a broadcast
                                ' that reaches three clients produces three replies with the same
                                ' id.
                                Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + Chr(2))
                            End If


                            ' Only a named target stops the loop; a broadcast keeps enumerating
                            ' the whole table.
                            If Command_Args.dataArray(5) <> "BROADCAST" Then Exit For
                        End If

                    Next x

                    If bClientFound = False Then
                        Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
                    End If

                End SyncLock
            Catch ex As Exception
                WriteDebug("ERROR: Exception in OtherCommand_SendMessage  : " & ex.Message)
                ' An exception after some sends have already been answered adds an "error" reply
                ' after those "ok" replies.
                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
            End Try

        End Sub

        ''' <summary>
        ''' Matches the target by dataArray(4), not field 3 as the other relays do, and forwards the
        ''' whole array minus its first two fields. For example, a parms field 5 holding file data
        ''' travels unchanged to the target.
        ''' </summary>
        Protected Sub OtherCommand_SendFile(ByVal Command_Args As Command_Data)

            Try
                WriteDebug("Got SendFile request data from " & Command_Args.sender.Name & " : " & Command_Args.dataArray(5))

                Dim targetClient As ClientConnection
                Dim x As DictionaryEntry

                'Find currently connected client matching "TargetName"
                SyncLock ClientTable.SyncRoot

                    Dim bClientFound As Boolean = False
                    For Each x In ClientTable

                        targetClient = CType(x.Value, ClientConnection)

                        If targetClient.ReadyToRemove = False And targetClient.Connected And targetClient.Name = Command_Args.dataArray(4) Then

                            'Send Message to targetted Client.  This will adjust what Client does next
                            bClientFound = True

                            Command_Args.dataArray(0) = ""
                            Command_Args.dataArray(1) = ""

                            Dim tData As String = Join(Command_Args.dataArray, "|")
                            WriteDebug("Sending data to client...")

                            'Send command
                            If targetClient.SendData(tData.Substring(2) + Chr(2)) = False Then
                                'error on connection?
                                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
                            Else
                                WriteDebug("Sending ok to client.")
                                Command_Args.sender.SendData(Command_Args.id + "|ok" + Command_Args.id + Chr(2))
                            End If


                            Exit For
                        End If

                    Next x

                    If bClientFound = False Then
                        Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
                    End If

                End SyncLock
                ' This is logged after the lock is released, whether or not a client matched.
                WriteDebug("Done sending data to client")
            Catch ex As Exception
                WriteDebug("ERROR: Exception in OtherCommand_SendFile  : " & ex.Message)
                Command_Args.sender.SendData(Command_Args.id + "|error" + Command_Args.id + Chr(2))
            End Try

        End Sub

#End Region

    End Class

End Namespace
