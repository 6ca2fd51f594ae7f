' Serves music-player requests from HSTouch clients. Each handler splits the pipe-delimited
' parameter string and passes the whole array to GetMusicAPI, which returns a player holder by
' reference. It then checks that enough fields are present, calls the player through mapi.API and
' replies to the sender with the request id, a "|" and a body ending in Chr(2). Fields from index
' 2 onward carry the command or mode and its arguments. List replies separate items with Chr(3),
' and the playlist reply also separates rows with Chr(4). Failures come back as "ERROR" replies
' rather than exceptions, and a finished command reports success through ReplySuccess.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices
Imports System.Text
Imports HomeSeerAPI
Imports SyvoNia

Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer

    ''' <summary>
    ''' Runs one player command. The command number is in field 2, and up to three optional
    ''' arguments are in fields 3 to 5. Every failure sends an ERROR reply and exits, so
    ''' ReplySuccess at the end is reached only when the chosen branch completes.
    ''' </summary>
    Protected Sub MusicCommand_PlayerCommand(Command_Args As Command_Data)

        Dim mapi As clsMusicAPIHold = Nothing
        Dim iCmd As Integer
        Dim iVal As Integer

        Dim SValue As String = ""
        Dim SValue2 As String = ""
        Dim SValue3 As String = ""


        Try
            ' Split turns the parameter string into fields: for example "a|b|7|40" becomes four
            ' fields, with the command 7 in field 2 and the argument 40 in field 3.
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        ' GetMusicAPI fills mapi through its ByRef argument. A Nothing holder, or a holder without
        ' an API, ends the request with a plain ERROR.
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, mapi)
        If mapi Is Nothing OrElse mapi.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End If
        ' At least three fields are needed, because the command number is read from index 2.
        If Command_Args.dataArray.Length < 3 Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End If
        iCmd = GetStringNumber(Command_Args.dataArray(2))  'the actual integer value of the command to call
        Dim e_Com As music_commands = iCmd 'this class of Enum contains what commands to call, but it are stored with a number, I used this when writing the routine just to verify that the number passed
        'is a valid use of the ENUM as long as it is an integer as passing numbers, even if they aren't commands defined in the enum... so just here to verify that.
        iVal = -1
        SValue = ""
        SValue2 = ""
        SValue3 = ""

        ' Optional arguments are read in nested steps. The fourth field supplies both iVal (as a
        ' number) and SValue (as raw text), the fifth supplies SValue2 and the sixth SValue3.
        ' Missing fields leave iVal at -1 and the strings empty. For example, "...|15|9|15" gives
        ' iVal 15 and SValue "15".
        If UBound(Command_Args.dataArray) >= 3 Then
            iVal = GetStringNumber(Command_Args.dataArray(3))
            SValue = Command_Args.dataArray(3)
            If UBound(Command_Args.dataArray) >= 4 Then
                SValue2 = Command_Args.dataArray(4)
                If UBound(Command_Args.dataArray) >= 5 Then
                    SValue3 = Command_Args.dataArray(5)
                End If
            End If
        End If

        ' The log shows the raw number next to the enum name, so a number with no matching member
        ' is visible as a bare number.
        WriteDebug("PlayerCommand: " & iCmd.ToString & "->" & e_Com.ToString)
        Select Case e_Com

            ' This branch makes no player call but still falls through to ReplySuccess.
            Case music_commands.j99_PH
                Try
                Catch ex As Exception
                End Try

            ' Each argument-free command wraps a single API call. An exception from the player
            ' turns into an ERROR reply, and Exit Sub keeps ReplySuccess from also being sent.
            Case music_commands.play
                Try
                    mapi.API.Play()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.pause
                Try
                    mapi.API.Pause()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.playifpaused
                Try
                    mapi.API.PlayIfPaused()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.stop
                Try
                    mapi.API.StopPlay()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.tracknext
                Try
                    mapi.API.TrackNext()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.trackprev
                Try
                    mapi.API.TrackPrev()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.start
                Try
                    mapi.API.StartPlay()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.volumeup
                Try
                    mapi.API.VolumeUp()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.volumedown
                Try
                    mapi.API.VolumeDown()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.mute
                Try
                    mapi.API.Mute()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.unmute
                Try
                    mapi.API.UnMute()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.shuffle_toggle
                Try
                    mapi.API.ShuffleToggle()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            ' An iVal of -1 means no fourth field was given, so the request is rejected before the
            ' property is set. Any other negative number is rejected the same way.
            Case music_commands.shuffle
                If iVal < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Shuffle) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    mapi.API.Shuffle = iVal
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.repeat
                If iVal < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Repeat) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    mapi.API.Repeat = iVal
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.volume
                If iVal < 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Volume) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    mapi.API.Volume = iVal
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            ' The track name only has to be non-blank after trimming, but the untrimmed SValue is
            ' what goes to SkipToTrack.
            Case music_commands.skiptotrack

                If SValue Is Nothing Then SValue = ""
                If SValue.Trim.Length = 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (Track Name) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    mapi.API.SkipToTrack(SValue)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            ' CInt runs inside the Try, so text that is not numeric comes back as a plain ERROR
            ' rather than the missing-parameter message.
            Case music_commands.skiptoposition
                If SValue Is Nothing Then SValue = ""
                If SValue.Trim.Length = 0 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - Additional Parameter (position) Missing " & Chr(2))
                    Exit Sub
                End If
                Try
                    mapi.API.PlayerPosition = CInt(SValue)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            ' No arguments are checked here; any of the three values that was not supplied is
            ' passed as an empty string.
            Case music_commands.addtracktocurrentplaylist
                Try
                    mapi.API.AddTrackToCurrentPlaylist(SValue, SValue2, SValue3)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            Case music_commands.clearcurrentplaylist
                Try
                    mapi.API.ClearCurrentPlaylist()
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
                    Exit Sub
                End Try

            ' Command numbers that match no case, including numbers outside the enum, end up here.
            Case Else
                Command_Args.sender.SendData(Command_Args.id & "|ERROR - Unknown Command " & Chr(2))
                Exit Sub
        End Select

        ' The reply is sent only after a branch has finished without calling Exit Sub.
        ReplySuccess(Command_Args)
    End Sub


    ''' <summary>
    ''' Answers library queries. Field 2 selects mode 1 to 6: tracks, albums, artists, playlist
    ''' tracks, genres or playlists. Each result array is joined with Chr(3) and sent as "id|items"
    ''' followed by Chr(2).
    ''' </summary>
    Protected Sub MusicCommand_PlayerGetList(Command_Args As Command_Data)
        Dim mapi As clsMusicAPIHold = Nothing

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, mapi)

        ' OrElse stops at a Nothing holder before dataArray is touched. Field 2, which holds the
        ' mode, must exist.
        If mapi Is Nothing = True OrElse Command_Args.dataArray.Length < 3 OrElse mapi.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End If
        Dim mode As Integer = GetStringNumber(Command_Args.dataArray(2).Trim)
        Dim sl As String()
        Select Case mode
            Case 1

                ' Mode 1 reads three filter fields (indices 3 to 5), so the array needs at least
                ' six entries.
                If Command_Args.dataArray.Length < 6 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 1" & Chr(2))
                    Exit Sub
                End If
                Try
                    sl = mapi.API.LibGetTracks(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim, Command_Args.dataArray(5).Trim)
                Catch ex As Exception
                    sl = Nothing
                End Try

                ' An exception from the library, a Nothing result and an empty array all produce
                ' the same "call failed" reply.
                If sl Is Nothing = True OrElse sl.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Sub
                End If
                ' The track list is sorted only when fields 3 and 4 are both blank; otherwise the
                ' order returned by LibGetTracks is kept.
                If Command_Args.dataArray(3).Trim = "" And Command_Args.dataArray(4).Trim = "" Then
                    sl = SortArray(sl)

                End If
                ' For example, with id 12 and tracks A and B the reply is "12|A" & Chr(3) & "B" &
                ' Chr(2).
                Command_Args.sender.SendData(Command_Args.id & "|" & Join(sl, Chr(3)) & Chr(2))
                Exit Sub
            Case 2

                ' Modes 2 and 3 each take two filters (indices 3 and 4), so five entries are
                ' required.
                If Command_Args.dataArray.Length < 5 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 2" & Chr(2))
                    Exit Sub
                End If
                Try
                    sl = mapi.API.LibGetAlbums(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim)
                Catch ex As Exception
                    sl = Nothing
                End Try
                If sl Is Nothing = True OrElse sl.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Sub
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & Join(sl, Chr(3)) & Chr(2))
                Exit Sub
            Case 3

                If Command_Args.dataArray.Length < 5 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 3" & Chr(2))
                    Exit Sub
                End If
                Try
                    sl = mapi.API.LibGetArtists(Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim)
                Catch ex As Exception
                    sl = Nothing
                End Try
                ' This condition gives the same result as the other modes' checks: a Nothing or
                ' empty result is treated as a failure.
                If sl Is Nothing = True Or (sl IsNot Nothing AndAlso sl.Length < 1) Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Sub
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & Join(sl, Chr(3)) & Chr(2))
                Exit Sub
            Case 4

                ' Mode 4 takes a single argument in field 3, so four entries are enough.
                If Command_Args.dataArray.Length < 4 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - low params for mode 4" & Chr(2))
                    Exit Sub
                End If
                Try
                    sl = mapi.API.LibGetPlaylistTracks(Command_Args.dataArray(3).Trim)
                Catch ex As Exception
                    sl = Nothing
                End Try
                ' Unlike the other modes, a missing or empty playlist is reported as "No Data"
                ' rather than as an error.
                If sl Is Nothing Then
                    Command_Args.sender.SendData(Command_Args.id & "|No Data" & Chr(2))
                    Exit Sub
                End If
                If sl.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|No Data" & Chr(2))
                    Exit Sub
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & Join(sl, Chr(3)) & Chr(2))
                Exit Sub
            ' Modes 5 and 6 read nothing beyond the mode field, so there is no length check beyond
            ' the three fields already required.
            Case 5
                Try
                    sl = mapi.API.LibGetGenres()
                Catch ex As Exception
                    sl = Nothing
                End Try
                If sl Is Nothing = True OrElse sl.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Sub
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & Join(sl, Chr(3)) & Chr(2))
                Exit Sub
            Case 6
                Try
                    sl = mapi.API.LibGetPlaylists()
                Catch ex As Exception
                    sl = Nothing
                End Try
                If sl Is Nothing = True OrElse sl.Length < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR - call failed" & Chr(2))
                    Exit Sub
                End If
                Command_Args.sender.SendData(Command_Args.id & "|" & Join(sl, Chr(3)) & Chr(2))
                Exit Sub
            Case Else
                Command_Args.sender.SendData(Command_Args.id & "|ERROR - bad mode" & Chr(2))
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Starts playback from the eight selection values in fields 2 to 9, passed trimmed and in
    ''' order to PlayMusic.
    ''' </summary>
    Protected Sub MusicCommand_PlayerPlay(Command_Args As Command_Data)
        ''PLAYMUSIC= mode| pl |track|album|performer|genre|year|utc

        Dim mapi As clsMusicAPIHold = Nothing

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, mapi)
        If mapi Is Nothing OrElse mapi.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End If
        ' Ten entries means indices 0 to 9, which leaves exactly the eight music values at indices
        ' 2 to 9. Extra fields are ignored.
        If Command_Args.dataArray.Length < 10 Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR - Need all 8 music parameters" & Chr(2))
            Exit Sub
        End If

        Try
            mapi.API.PlayMusic(Command_Args.dataArray(2).Trim, Command_Args.dataArray(3).Trim, Command_Args.dataArray(4).Trim, Command_Args.dataArray(5).Trim, Command_Args.dataArray(6).Trim, Command_Args.dataArray(7).Trim, Command_Args.dataArray(8).Trim, Command_Args.dataArray(9).Trim)
        Catch ex As Exception
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End Try
        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' Sends the current playlist as rows. Each row is name, artist, album and length separated by
    ''' Chr(3), rows are separated by Chr(4), and the trailing row separator is removed before
    ''' sending.
    ''' </summary>
    Protected Sub MusicCommand_PlayerPlayList(Command_Args As Command_Data)
        ' The outer Try catches anything the inner handlers miss, logs it through WriteMon and
        ' replies with ERROR-3 and the exception message.
        Try
            Dim mapi As clsMusicAPIHold = Nothing
            Try
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, mapi)
            If mapi Is Nothing OrElse mapi.API Is Nothing Then
                ' Each error code marks a stage of failure: ERROR-1 means no player, ERROR-2 means
                ' no playlist or an empty one, ERROR-3 means an exception.
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-1" & Chr(2))
                Exit Sub
            End If
            Dim o As Object()
            Try
                ' The entries are plain Objects. Their name, artist, album and length members are
                ' resolved at run time, which Option Strict Off allows.
                o = mapi.API.GetCurrentPlaylist
            Catch ex As Exception
                o = Nothing
            End Try

            If o Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-2" & Chr(2))
                Exit Sub
            End If

            If o.Length < 1 Then
                Command_Args.sender.SendData(Command_Args.id & "|ERROR-2" & Chr(2))
                Exit Sub
            End If

            Dim sb As New StringBuilder
            Dim i As Integer

            Command_Args.sRet = ""
            For i = 0 To o.Length - 1 Step 1
                Try
                    ' Each field has its own Try, so a missing or Nothing member leaves that
                    ' column empty while its separator is still appended. Every row therefore
                    ' keeps four columns.
                    Try
                        sb.Append(o(i).name.ToString)
                    Catch ex As Exception
                        'do nothing really
                    End Try
                    sb.Append(Chr(3))

                    Try
                        sb.Append(o(i).artist.ToString)
                    Catch ex As Exception
                        'do nothing really
                    End Try
                    sb.Append(Chr(3))

                    Try
                        sb.Append(o(i).album.ToString)
                    Catch ex As Exception
                        'do nothing really
                    End Try
                    sb.Append(Chr(3))

                    Try
                        sb.Append(o(i).length.ToString)
                    Catch ex As Exception
                        'do nothing really
                    End Try
                    ' Chr(4) ends every row, including the last one; that final separator is
                    ' removed after the loop.
                    sb.Append(Chr(4))
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR-3, " & ex.Message & Chr(2))
                    Exit Sub
                End Try
            Next

            Command_Args.sRet = sb.ToString
            ' Only the final row separator is removed, because each row ends in exactly one Chr(4)
            ' preceded by a Chr(3). For example, two rows T1,A1,L1,200 and T2,A2,L2,180 become
            ' "T1·A1·L1·200¶T2·A2·L2·180", where · is Chr(3) and ¶ is Chr(4).
            Command_Args.sRet = Command_Args.sRet.TrimEnd(Chr(4))

            ' The reply is the request id, "|", the row text built above and the Chr(2)
            ' terminator.
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        Catch ex As Exception
            ' The exception is logged to the monitor as well as being sent to the client, so
            ' failures also show up on the server side.
            SyvoNia.Global_Utils.WriteMon("HSTouch Server ERROR", "Exception in MusicCommand_PlayerPlayList line  : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Command_Args.sender.SendData(Command_Args.id & "|ERROR-3, " & ex.Message & Chr(2))
        End Try

    End Sub

End Class
End Namespace
