' Routes media-player API calls from remote clients to the plugin that each client has chosen. A
' client first calls SetPlugin, which finds a registered plugin by name and instance and stores
' that plugin's remote API object in a concurrent dictionary keyed by the caller's client id.
' Every later call looks up that object by the same id, forwards its arguments unchanged and
' returns the plugin's result. When no plugin is bound for the caller, or the forwarded call
' throws, most members swallow the exception and return a fallback such as Nothing, False, 0 or a
' new empty object, so callers cannot tell a failure from an empty result.
Imports System.Collections.Concurrent
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service
Imports Scheduler

Namespace SyvoNia
''' <summary>
''' Class that hosts the remoted API interface
''' </summary>
''' <remarks>Incoming remote calls (via TCP) come in and get executed here, then the result is passed back to the calling client</remarks>
<Serializable, Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
<ScsServiceAttribute()>
Public Class clsHSMedia
    Inherits ScsService
    Implements IMediaAPI_HS

    ''' <summary>
    ''' Keyed by the SCS client id of each connection, so each client has at most one bound plugin
    ''' and clients never see each other's binding. The concurrent type lets calls arriving on
    ''' different client connections read and rebind entries at the same time.
    ''' </summary>
    Private MediaPlugins As New ConcurrentDictionary(Of Integer, IAllRemoteAPI)


    ''' <summary>
    ''' Binds the calling client to the plugin whose name and instance match, ignoring case on both.
    ''' For example, "Player"/"Room1" matches a holder named "PLAYER" with instance "room1". The
    ''' loop does not stop at the first hit, so if several holders match, the last one enumerated
    ''' wins. With no match, the client's existing binding, if any, is left as it was.
    ''' </summary>
    Public Sub SetPlugin(ByVal plugin_name As String, ByVal plugin_instance As String) Implements IMediaAPI_HS.SetPlugin
        Dim p As PluginHolder
        Dim id As Integer

        ' The id is read once from the connection making this call. Every other member uses the
        ' same CurrentClient.ClientId as its lookup key, which is why SetPlugin must run on a
        ' connection before its other calls can reach a plugin.
        id = CurrentClient.ClientId
        Try
            ' Any exception inside the loop ends the search silently, such as one from calling
            ' ToLower on a Nothing argument. Bindings made before the exception stay in place.
            For Each kvp As KeyValuePair(Of String, AbstractPluginHolder) In PluginUtil.IOobjs
                p = kvp.Value
                ' Holders stored as Nothing are skipped rather than compared.
                If Not p Is Nothing Then
                    ' Both sides are lowercased before comparing, which makes the match
                    ' case-insensitive. And is not short-circuiting, so both comparisons are
                    ' always evaluated.
                    If p.PluginName.ToLower = plugin_name.ToLower And p.InstanceName.ToLower = plugin_instance.ToLower Then
                        ' The existing entry is removed first because TryAdd does not overwrite.
                        ' Without the removal, TryAdd would return False and leave the old plugin
                        ' bound.
                        If MediaPlugins.ContainsKey(id) Then
                            Dim removed As IAllRemoteAPI = Nothing
                            Call MediaPlugins.TryRemove(id, removed)
                        End If
                        ' obj_ref is the remote API object that all forwarding members below call
                        ' into.
                        Call MediaPlugins.TryAdd(id, p.obj_ref)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

#Region "Media Plugin API"
    ''' <summary>
    ''' Like every forwarder below, indexing the dictionary with the caller's id throws
    ''' KeyNotFoundException when SetPlugin has not bound a plugin for this client. The catch
    ''' absorbs that, along with any error raised by the plugin, and falls through to the fallback
    ''' return.
    ''' </summary>
    Public Function CurrentlyPlaying() As Lib_Entry_Key Implements IMediaAPI_HS.CurrentlyPlaying
        Try
            Return MediaPlugins(CurrentClient.ClientId).CurrentlyPlaying

        Catch ex As Exception

        End Try
        ' The fallback is a freshly constructed key rather than Nothing, so callers receive an
        ' object even on failure.
        Return New Lib_Entry_Key
    End Function

    Public Function CurrentPlayList() As Lib_Entry_Key() Implements IMediaAPI_HS.CurrentPlayList
        Try
            Return MediaPlugins(CurrentClient.ClientId).CurrentPlayList
        Catch ex As Exception

        End Try
        ' Returns Nothing rather than an empty array, so callers iterating the result must check
        ' for it.
        Return Nothing
    End Function

    ''' <summary>
    ''' A False result covers both a plugin refusal and an unbound client.
    ''' </summary>
    Public Function CurrentPlayListAdd(ByVal TrackKeys() As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.CurrentPlayListAdd
        Try
            Return MediaPlugins(CurrentClient.ClientId).CurrentPlayListAdd(TrackKeys)
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Sub CurrentPlayListClear() Implements IMediaAPI_HS.CurrentPlayListClear
        Try
            MediaPlugins(CurrentClient.ClientId).CurrentPlayListClear()
        Catch ex As Exception

        End Try
    End Sub

    Public Function CurrentPlayListCount() As Integer Implements IMediaAPI_HS.CurrentPlayListCount
        Try
            Return MediaPlugins(CurrentClient.ClientId).CurrentPlayListCount
        Catch ex As Exception

        End Try
        ' Returns 0 on failure, which is indistinguishable from an empty playlist.
        Return 0
    End Function

    ''' <summary>
    ''' Start and Count reach the plugin exactly as given. No range checking happens here, so the
    ''' plugin handles out-of-range values.
    ''' </summary>
    Public Function CurrentPlayListRange(ByVal Start As Integer, ByVal Count As Integer) As Lib_Entry_Key() Implements IMediaAPI_HS.CurrentPlayListRange
        Try
            Return MediaPlugins(CurrentClient.ClientId).CurrentPlayListRange(Start, Count)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function CurrentPlayListSet(ByVal TrackKeys() As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.CurrentPlayListSet
        Try
            Return MediaPlugins(CurrentClient.ClientId).CurrentPlayListSet(TrackKeys)
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' The artist, genre and Lib_Type filters are passed straight through and applied by the
    ''' plugin. Nothing comes back on failure.
    ''' </summary>
    Public Function LibGetAlbums(ByVal artist As String, ByVal genre As String, ByVal Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetAlbums
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetAlbums(artist, genre, Lib_Type)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetArtists(ByVal album As String, ByVal genre As String, ByVal Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetArtists
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetArtists(album, genre, Lib_Type)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetEntry(ByVal Key As Lib_Entry_Key) As Lib_Entry Implements IMediaAPI_HS.LibGetEntry
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetEntry(Key)
        Catch ex As Exception

        End Try
        ' As with CurrentlyPlaying, failure yields a new empty entry rather than Nothing.
        Return New Lib_Entry
    End Function

    Public Function LibGetGenres(ByVal Lib_Type As UShort) As String() Implements IMediaAPI_HS.LibGetGenres
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetGenres(Lib_Type)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetLibrary() As Lib_Entry() Implements IMediaAPI_HS.LibGetLibrary
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibrary
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetLibrarybyLibType(ByVal Lib_Type As UShort) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibrarybyLibType
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibrarybyLibType(Lib_Type)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetLibraryCount() As Integer Implements IMediaAPI_HS.LibGetLibraryCount
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryCount
        Catch ex As Exception

        End Try
        ' Zero is returned both for an unbound client and for a genuinely empty library.
        Return 0
    End Function

    Public Function LibGetLibraryCountbyEntryType(ByVal EntryType As eLib_Media_Type) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyEntryType
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryCountbyEntryType(EntryType)
        Catch ex As Exception

        End Try
        Return 0
    End Function

    Public Function LibGetLibraryCountbyLibType(ByVal Lib_Type As UShort) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyLibType
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryCountbyLibType(Lib_Type)
        Catch ex As Exception

        End Try
        Return 0
    End Function

    Public Function LibGetLibraryCountbyType(ByVal Lib_Type As UShort, ByVal EntryType As eLib_Media_Type) As Integer Implements IMediaAPI_HS.LibGetLibraryCountbyType
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryCountbyType(Lib_Type, EntryType)
        Catch ex As Exception

        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Paging values are forwarded unchecked, and a failed or unbound call returns Nothing instead
    ''' of an empty page.
    ''' </summary>
    Public Function LibGetLibraryRange(ByVal Start As Integer, ByVal Count As Integer) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRange
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryRange(Start, Count)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetLibraryRangebyEntryType(ByVal Start As Integer, ByVal Count As Integer, ByVal EntryType As eLib_Media_Type) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyEntryType
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryRangebyEntryType(Start, Count, EntryType)

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetLibraryRangebyLibType(ByVal Start As Integer, ByVal Count As Integer, ByVal LibType As UShort) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyLibType
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryRangebyLibType(Start, Count, LibType)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetLibraryRangebyType(ByVal Start As Integer, ByVal Count As Integer, ByVal LibType As UShort, ByVal EntryType As eLib_Media_Type) As Lib_Entry() Implements IMediaAPI_HS.LibGetLibraryRangebyType
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryRangebyType(Start, Count, LibType, EntryType)

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetLibraryTypes() As Lib_Type() Implements IMediaAPI_HS.LibGetLibraryTypes
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetLibraryTypes
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The optional Lib_Type defaults to 0 and is forwarded as is, so a caller that omits it passes
    ''' 0 to the plugin.
    ''' </summary>
    Public Function LibGetPlaylists(Optional ByVal Lib_Type As UShort = 0) As Playlist_Entry() Implements IMediaAPI_HS.LibGetPlaylists
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetPlaylists(Lib_Type)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetPlaylistTracks(ByVal Playlist As Playlist_Entry) As Lib_Entry() Implements IMediaAPI_HS.LibGetPlaylistTracks
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetPlaylistTracks(Playlist)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function LibGetTracks(ByVal artist As String, ByVal album As String, ByVal genre As String, ByVal Lib_Type As UShort) As Lib_Entry_Key() Implements IMediaAPI_HS.LibGetTracks
        Try
            Return MediaPlugins(CurrentClient.ClientId).LibGetTracks(artist, album, genre, Lib_Type)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads False both when the plugin is not loading and when no plugin is bound for the caller.
    ''' </summary>
    ReadOnly Property LibLoading As Boolean Implements IMediaAPI_HS.LibLoading
        Get
            Try
                Return MediaPlugins(CurrentClient.ClientId).LibLoading
            Catch ex As Exception

            End Try
            Return False
        End Get

    End Property

    ''' <summary>
    ''' Command members return nothing, so a failed play, including one from an unbound client, is
    ''' invisible to the remote caller.
    ''' </summary>
    Public Sub Play(ByVal Key As Lib_Entry_Key) Implements IMediaAPI_HS.Play
        Try
            MediaPlugins(CurrentClient.ClientId).Play(Key)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub PlayGenre(ByVal GenreName As String, ByVal Lib_Type As UShort, ByVal EntryType As eLib_Media_Type) Implements IMediaAPI_HS.PlayGenre
        Try
            MediaPlugins(CurrentClient.ClientId).PlayGenre(GenreName, Lib_Type, EntryType)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub PlayGenreAt(ByVal GenreName As String, ByVal Lib_Type As UShort, ByVal EntryType As eLib_Media_Type, ByVal Start_Track As Lib_Entry_Key) Implements IMediaAPI_HS.PlayGenreAt
        Try
            MediaPlugins(CurrentClient.ClientId).PlayGenreAt(GenreName, Lib_Type, EntryType, Start_Track)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' False is returned on any exception, the same value a plugin might return to reject the
    ''' playlist.
    ''' </summary>
    Public Function Playlist_Add(ByVal Playlist As Playlist_Entry) As Boolean Implements IMediaAPI_HS.Playlist_Add
        Try
            Return MediaPlugins(CurrentClient.ClientId).Playlist_Add(Playlist)
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function Playlist_Add_Track(ByVal Playlist As Playlist_Entry, ByVal TrackKey As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.Playlist_Add_Track
        Try
            Return MediaPlugins(CurrentClient.ClientId).Playlist_Add_Track(Playlist, TrackKey)
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function Playlist_Add_Tracks(ByVal Playlist As Playlist_Entry, ByVal TrackKeys() As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.Playlist_Add_Tracks
        Try
            Return MediaPlugins(CurrentClient.ClientId).Playlist_Add_Tracks(Playlist, TrackKeys)
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function Playlist_Delete(ByVal Playlist As Playlist_Entry) As Boolean Implements IMediaAPI_HS.Playlist_Delete
        Try
            Return MediaPlugins(CurrentClient.ClientId).Playlist_Delete(Playlist)
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function Playlist_Delete_Track(ByVal Playlist As Playlist_Entry, ByVal TrackKey As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.Playlist_Delete_Track
        Try
            Return MediaPlugins(CurrentClient.ClientId).Playlist_Delete_Track(Playlist, TrackKey)
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Function Playlist_Delete_Tracks(ByVal Playlist As Playlist_Entry, ByVal TrackKeys() As Lib_Entry_Key) As Boolean Implements IMediaAPI_HS.Playlist_Delete_Tracks
        Try
            Return MediaPlugins(CurrentClient.ClientId).Playlist_Delete_Tracks(Playlist, TrackKeys)
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Sub PlayPlaylist(ByVal Playlist As Playlist_Entry) Implements IMediaAPI_HS.PlayPlaylist
        Try
            MediaPlugins(CurrentClient.ClientId).PlayPlaylist(Playlist)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub PlayPlaylistAt(ByVal Playlist As Playlist_Entry, ByVal Start_Key As Lib_Entry_Key) Implements IMediaAPI_HS.PlayPlaylistAt
        Try
            MediaPlugins(CurrentClient.ClientId).PlayPlaylistAt(Playlist, Start_Key)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Match criteria go to the plugin untouched. Errors are absorbed like those of the other
    ''' commands.
    ''' </summary>
    Sub PlayMatch(ByVal MatchInfo As Play_Match_Info) Implements IMediaAPI_HS.PlayMatch
        Try
            MediaPlugins(CurrentClient.ClientId).PlayMatch(MatchInfo)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A new Response_Object is returned on failure, so callers always get an object back.
    ''' </summary>
    Public Function GetMatch(ByVal QData As Query_Object) As Response_Object Implements IMediaAPI_HS.GetMatch
        Try
            Return MediaPlugins(CurrentClient.ClientId).GetMatch(QData)
        Catch ex As Exception

        End Try
        Return New Response_Object
    End Function

    Function Playlist_Add_Matched_Tracks(ByVal Playlist As Playlist_Entry, ByVal MatchInfo As Play_Match_Info) As Boolean Implements IMediaAPI_HS.Playlist_Add_Matched_Tracks
        Try
            Return MediaPlugins(CurrentClient.ClientId).Playlist_Add_Matched_Tracks(Playlist, MatchInfo)
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' As with the other commands, an unbound client's pause is dropped silently.
    ''' </summary>
    Public Sub Pause() Implements IMediaAPI_HS.Pause
        Try
            MediaPlugins(CurrentClient.ClientId).Pause()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Direction defaults to eVolumeDirection.Both when omitted. Amount passes through without
    ''' clamping here.
    ''' </summary>
    Public Sub AdjustVolume(ByVal Amount As Integer, Optional ByVal Direction As eVolumeDirection = eVolumeDirection.Both) Implements IMediaAPI_HS.AdjustVolume
        Try
            MediaPlugins(CurrentClient.ClientId).AdjustVolume(Amount, Direction)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the same forwarding as the other commands. The catch inspects some state but still
    ''' absorbs the exception, so the caller receives no error.
    ''' </summary>
    Public Sub Halt() Implements IMediaAPI_HS.Halt
        Try
            MediaPlugins(CurrentClient.ClientId).Halt()
        Catch ex As Exception
            If Me Is Nothing OrElse Me.CurrentClient Is Nothing OrElse MediaPlugins Is Nothing Then
                Dim msg = ex.Message
            End If
        End Try
    End Sub

    Public Sub Mute(ByVal Mode As mute_modes) Implements IMediaAPI_HS.Mute
        Try
            MediaPlugins(CurrentClient.ClientId).Mute(Mode)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' When the lookup or the plugin throws, Get ends without a Return, and Visual Basic yields the
    ''' type's default, the zero value of mute_modes.
    ''' </summary>
    ReadOnly Property Muted As mute_modes Implements IMediaAPI_HS.Muted
        Get
            Try
                Return MediaPlugins(CurrentClient.ClientId).Muted
            Catch ex As Exception

            End Try
        End Get
    End Property

    ''' <summary>
    ''' By the same fall-through, the position reads as 0 on failure, exactly like a real position
    ''' of zero.
    ''' </summary>
    ReadOnly Property PlayerPosition As Integer Implements IMediaAPI_HS.PlayerPosition
        Get
            Try
                Return MediaPlugins(CurrentClient.ClientId).PlayerPosition
            Catch ex As Exception

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Any exception is absorbed here, as it is for the other commands.
    ''' </summary>
    Public Sub Repeat(ByVal Mode As repeat_modes) Implements IMediaAPI_HS.Repeat
        Try
            MediaPlugins(CurrentClient.ClientId).Repeat(Mode)
        Catch ex As Exception
            Dim msg = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' On failure this reports the zero value of repeat_modes through the implicit default return.
    ''' </summary>
    ReadOnly Property Repeating As repeat_modes Implements IMediaAPI_HS.Repeating
        Get
            Try
                Return MediaPlugins(CurrentClient.ClientId).Repeating
            Catch ex As Exception

            End Try
        End Get
    End Property

    ''' <summary>
    ''' PlaylistKey defaults to -1 when omitted and is forwarded unchanged. The plugin decides how
    ''' to treat that value.
    ''' </summary>
    Public Sub SelectTrack(ByVal TrackKey As Integer, Optional ByVal PlaylistKey As Integer = -1) Implements IMediaAPI_HS.SelectTrack
        Try
            MediaPlugins(CurrentClient.ClientId).SelectTrack(TrackKey, PlaylistKey)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Shuffle(ByVal Mode As shuffle_modes) Implements IMediaAPI_HS.Shuffle
        Try
            MediaPlugins(CurrentClient.ClientId).Shuffle(Mode)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On failure this reports the zero value of shuffle_modes through the implicit default return.
    ''' </summary>
    ReadOnly Property Shuffled As shuffle_modes Implements IMediaAPI_HS.Shuffled
        Get
            Try
                Return MediaPlugins(CurrentClient.ClientId).Shuffled
            Catch ex As Exception

            End Try
        End Get

    End Property

    ''' <summary>
    ''' SkipValue goes to the plugin unchanged, with no bounds applied here.
    ''' </summary>
    Public Sub SkipTracks(ByVal SkipValue As Integer) Implements IMediaAPI_HS.SkipTracks
        Try
            MediaPlugins(CurrentClient.ClientId).SkipTracks(SkipValue)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike every other member, no Try surrounds this call. A missing binding
    ''' (KeyNotFoundException) or a plugin error therefore propagates out to the remote caller
    ''' instead of being absorbed.
    ''' </summary>
    Public Sub SkipToTrack(ByVal TrackName As String) Implements IMediaAPI_HS.SkipToTrack
        MediaPlugins(CurrentClient.ClientId).SkipToTrack(TrackName)
    End Sub

    ''' <summary>
    ''' On failure this returns the zero value of player_state_values, which the caller cannot tell
    ''' apart from a real state with that value.
    ''' </summary>
    ReadOnly Property State As player_state_values Implements IMediaAPI_HS.State
        Get
            Try
                Return MediaPlugins(CurrentClient.ClientId).State

            Catch ex As Exception

            End Try
        End Get

    End Property

    ''' <summary>
    ''' Volume reads as 0 on failure, the same as a real volume of zero.
    ''' </summary>
    ReadOnly Property Volume As Integer Implements IMediaAPI_HS.Volume
        Get
            Try
                Return MediaPlugins(CurrentClient.ClientId).Volume

            Catch ex As Exception

            End Try
        End Get

    End Property

#End Region


End Class
End Namespace
