' Wraps a media player plug-in, reached through the IMediaAPI_HS reference passed to the
' constructor, so callers can drive playback and browse a music library with simple calls.
' Transport, volume, mute, shuffle and repeat members forward straight to that reference. The
' properties read their values from it on every access rather than from the fields declared below.
' The library browsing functions return string arrays whose items join a display title and a key
' with the Chr(31) unit separator. Each one first asks GetBasicMatch for a query-based answer and
' calls the plug-in's dedicated LibGet function only when that returns Nothing.
Imports HomeSeerAPI
Imports Scheduler.HSPI_HSTOUCH
Imports HSCF.Communication.ScsServices.Client

Namespace Scheduler.HSPI_HSTOUCH
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Public Class MusicAPI
    Private bPlayerMute As Boolean
    Private bShuffle As Boolean
    Private bRepeat As Boolean
    Private iVolume As Integer
    Private iPlayerPosition As Integer
    Private iPlayerState As Integer
	Private sCurrentTrack As String
	Private sCurrentStreamTitle As String
    Private sCurrentAlbum As String
    Private sCurrentArtist As String
    Private sCurrentAlbumArtPath As String
    ''' <summary>
    ''' Plug-in reference set by the constructor. Every member forwards through it, so it has to be
    ''' set before any other member is used.
    ''' </summary>
    Dim MusicClient As HomeSeerAPI.IMediaAPI_HS
	Dim WithEvents clientMediaCallback As IScsServiceClient(Of IMediaAPI_HS)

	''' <summary>
	''' Passes a query built by the caller straight to the plug-in; GetBasicMatch builds its own
	''' Query_Object for the same call.
	''' </summary>
	Public Function GetMatch(ByVal QData As Query_Object) As Response_Object
		Return MusicClient.GetMatch(QData)
	End Function

	Public Sub SetPlugin(ByVal PluginName As String, Optional PluginInstance As String = "")
		MusicClient.SetPlugin(PluginName, PluginInstance)
	End Sub

	Public Sub Play()
		' Exceptions from the plug-in are caught and dropped here, so Play returns quietly on
		' failure, whereas StartPlay makes the same call with no handler.
		Try
			MusicClient.Play(Nothing)
		Catch ex As Exception
			Dim s As String = ex.Message
		End Try
	End Sub

	Public Sub Pause()
		MusicClient.Pause()
	End Sub

	Public Sub PlayIfPaused()
		' Reads PlayerState, which is one remote State call, and starts playback only when it
		' equals the paused value; any other state, including stopped, leaves the player alone.
		If PlayerState = CInt(player_state_values.paused) Then
			Play()
		End If
	End Sub

	Public Sub PauseIfPlaying()
		' Same check as PlayIfPaused, pausing only when the state equals the playing value.
		If PlayerState = CInt(player_state_values.playing) Then
			Pause()
		End If
	End Sub

	Public Sub StopPlay()
		MusicClient.Halt()
	End Sub

	Public Sub TrackNext()
		' Moves one track forward; TrackPrev passes -1 to move one track back.
		MusicClient.SkipTracks(1)
	End Sub

	Public Sub TrackPrev()
		MusicClient.SkipTracks(-1)
	End Sub

	Public Sub StartPlay()
		MusicClient.Play(Nothing)
	End Sub

	Public Sub VolumeUp()
		' Raises the volume by a fixed step of 10 relative to the current level. VolumeDown lowers
		' it by the same step, while the Volume setter sends an absolute level.
		MusicClient.AdjustVolume(10, HomeSeerAPI.eVolumeDirection.volume_up)
	End Sub

	Public Sub VolumeDown()
		MusicClient.AdjustVolume(10, HomeSeerAPI.eVolumeDirection.volume_down)
	End Sub

	Public Sub Mute()
		MusicClient.Mute(mute_modes.eMuted)
	End Sub

    Public Sub UnMute()
        MusicClient.Mute(mute_modes.eUnMuted)
    End Sub

    Public Sub ShuffleToggle()
        Dim Shuf As shuffle_modes
        ' Reads the current mode from the plug-in and requests the opposite one. Any mode other
        ' than eShuffled counts as unshuffled, so the toggle then turns shuffle on.
        Shuf = MusicClient.Shuffled
        If Shuf = shuffle_modes.eShuffled Then
            MusicClient.Shuffle(shuffle_modes.eUnShuffled)
        Else
            MusicClient.Shuffle(shuffle_modes.eShuffled)
        End If
    End Sub

    Public Sub SkipToTrack(ByVal TrackName As String)
        MusicClient.SkipToTrack(TrackName)
    End Sub

    ''' <summary>
    ''' Builds a match on artist, album and genre and asks the plug-in to add the matching tracks to
    ''' a playlist entry whose key is 0.
    ''' </summary>
    Public Sub AddTrackToCurrentPlaylist(ByVal artist As String, ByVal album As String, ByVal genre As String)
        Dim match As New Play_Match_Info
        Dim pentry As New Playlist_Entry

        match.L2_Artist = artist
        match.L3_Album = album
        match.L1_Genre = genre

        pentry.Playlist_Key = 0 ' will create new playlist
        MusicClient.Playlist_Add_Matched_Tracks(pentry, match)
    End Sub

    Public Sub ClearCurrentPlaylist()
        MusicClient.Halt()
    End Sub

    ''' <summary>
    ''' Starts playback of tracks matching the given fields: Parm1 artist, Parm2 album, Parm3
    ''' playlist, Parm4 genre and Parm5 title. Parm6 and Parm7 are not read.
    ''' </summary>
    Public Sub PlayMusic(ByVal Parm1 As String, ByVal Parm2 As String, ByVal Parm3 As String, ByVal Parm4 As String, ByVal Parm5 As String, ByVal Parm6 As String, ByVal Parm7 As String, ByVal Parm8 As String)
        Dim match As New Play_Match_Info

        match.L2_Artist = Parm1
        match.L3_Album = Parm2
        match.Playlist = Parm3
        match.L1_Genre = Parm4
        ' An empty Parm5 makes Parm8 the title instead. For example, Parm5 = "" and Parm8 =
        ' "Intro" match the title Intro, while a non-empty Parm5 takes priority over Parm8.
        If Parm5 <> "" Then
            match.L4_Title = Parm5
        Else
            match.L4_Title = Parm8
        End If
        ' Restricts the match to single tracks.
        match.Lib_Media_Type = eLib_Media_Type.eMedia_Track
        MusicClient.PlayMatch(match)
    End Sub

    ''' <summary>
    ''' Returns one item per track key from the plug-in, each written as title, Chr(31), key. A key
    ''' with a non-empty string part uses that string, otherwise its integer part; so a title Song
    ''' with an empty sKey and iKey 42 becomes Song, Chr(31), 42.
    ''' </summary>
    Public Function LibGetTracks(ByVal Artist As String, ByVal Album As String, ByVal Genre As String) As String()
        Dim Keys() As Lib_Entry_Key
        Dim Entries() As String
        Dim i As Integer

        Keys = MusicClient.LibGetTracks(Artist, Album, Genre, 0)
        ' Sized from the upper bound so the result has exactly as many items as Keys.
        ReDim Entries(Keys.GetUpperBound(0))
        For i = 0 To Keys.GetUpperBound(0)
            If Keys(i).sKey <> "" Then
                Entries(i) = Keys(i).Title + Chr(31) + Keys(i).sKey
            Else
                Entries(i) = Keys(i).Title + Chr(31) + Keys(i).iKey.ToString
            End If
        Next
        Return Entries
    End Function

    ''' <summary>
    ''' Appends one Query_Data holding Value and DataType to QObject.QueryData, growing the array by
    ''' one on each call. QObject is ByRef, so the caller's variable is updated in place.
    ''' </summary>
    Public Sub AddQueryData(ByRef QObject As Query_Object, ByVal Value As String, ByVal DataType As Integer)
        Dim QData As New Query_Data
        Dim x As Integer

        ' x becomes the current count, which is also the index of the new slot, and a null array
        ' leaves x at 0. With two existing entries, x = 2, the array grows to three items and the
        ' new data lands at index 2.
        If Not (QObject.QueryData Is Nothing) Then x = QObject.QueryData.Length ' zero based

        ReDim QData.Data(0)
        QData.Data(0) = Value
        QData.DataType = DataType

        ' ReDim Preserve keeps the earlier entries while adding the slot at index x.
        ReDim Preserve QObject.QueryData(x)
        QObject.QueryData(x) = QData
    End Sub

    ''' <summary>
    ''' Runs a library query through GetMatch and returns its rows as title, Chr(31), key strings.
    ''' Up to four filters are added in order, each only when its data string is non-empty.
    ''' ResponseType tells the plug-in which kind of row to return. A response with no rows yields
    ''' Nothing, which the LibGet functions below use as their signal to fall back.
    ''' </summary>
    Public Function GetBasicMatch(ByVal ResponseType As eQRDataType, Optional ByVal Data1 As String = "", Optional ByVal DataType1 As eQRDataType = 0, Optional ByVal Data2 As String = "", Optional ByVal Datatype2 As eQRDataType = 0, Optional ByVal Data3 As String = "", Optional ByVal Datatype3 As eQRDataType = 0, Optional ByVal Data4 As String = "", Optional ByVal Datatype4 As eQRDataType = 0) As String()
        Dim Entries() As String = Nothing
        Dim QO As New Query_Object
        Dim Respond(0) As eQRDataType
        Dim Response As Response_Object
        Dim i As Integer

        QO = Nothing

        If Data1 <> "" Then AddQueryData(QO, Data1, DataType1)
        If Data2 <> "" Then AddQueryData(QO, Data2, Datatype2)
        If Data3 <> "" Then AddQueryData(QO, Data3, Datatype3)
        If Data4 <> "" Then AddQueryData(QO, Data4, Datatype4)

        ' Exactly one response type is requested, held in the single-item Respond array.
        Respond(0) = ResponseType
        QO.ResponseData = Respond

        Response = MusicClient.GetMatch(QO)
        ' use the results to build the entries for the table control
        If IsDBNull(Response) Then Return Nothing

        ' A null Data array and an empty one both leave Entries as Nothing.
        If Not Response.Data Is Nothing Then
            If Response.Data.Length > 0 Then
                Dim cnt As Integer = Response.Data.GetUpperBound(0)
                ReDim Entries(cnt)
                For i = 0 To cnt
                    ' Row keys are joined as returned, with none of the string-or-integer choice
                    ' made in LibGetTracks.
                    Dim st As String = Response.Data(i).Title & Chr(31) & Response.Data(i).Key
                    Entries(i) = st
                Next
            End If
        End If

        Return Entries
    End Function

    ''' <summary>
    ''' Asks for albums filtered by artist and genre. If the query gives no rows, the plug-in's
    ''' LibGetAlbums list of names is used, and each name gets Chr(31) and the key 0 appended, so
    ''' both paths yield the same title-separator-key shape. An empty artist or genre is dropped as
    ''' a filter by GetBasicMatch.
    ''' </summary>
    Public Function LibGetAlbums(ByVal Artist As String, ByVal Genre As String) As String()
        Dim Entries() As String = Nothing
        Dim i As Integer

        Entries = GetBasicMatch(eQRDataType.Album, Artist, eQRDataType.Artist, Genre, eQRDataType.Genre)
        If Entries Is Nothing Then
            Entries = MusicClient.LibGetAlbums(Artist, Genre, 0)
            If Not (Entries Is Nothing) Then
                If Entries.Length > 0 Then
                    For i = 0 To Entries.GetUpperBound(0)
                        Entries(i) = Entries(i) & Chr(31) & "0"
                    Next
                End If
            End If
        End If
        Return Entries
    End Function

    ''' <summary>
    ''' Same two-step lookup as LibGetAlbums, returning artists filtered by album and genre.
    ''' </summary>
    Public Function LibGetArtists(ByVal Album As String, ByVal Genre As String) As String()
        Dim Entries() As String = GetBasicMatch(eQRDataType.Artist, Album, eQRDataType.Album, Genre, eQRDataType.Genre)
        Dim i As Integer

        If Entries Is Nothing Then
            Entries = MusicClient.LibGetArtists(Album, Genre, 0)
            If Not (Entries Is Nothing) Then
                If Entries.Length > 0 Then
                    For i = 0 To Entries.GetUpperBound(0)
                        Entries(i) = Entries(i) & Chr(31) & "0"
                    Next
                End If
            End If
        End If

        Return Entries
    End Function

    ''' <summary>
    ''' Genres, with no filter; names from the fallback also get the placeholder key 0.
    ''' </summary>
    Public Function LibGetGenres() As String()
        Dim Entries() As String = GetBasicMatch(eQRDataType.Genre)
        Dim i As Integer

        If Entries Is Nothing Then
            Entries = MusicClient.LibGetGenres(0)
            If Not (Entries Is Nothing) Then
                If Entries.Length > 0 Then
                    For i = 0 To Entries.GetUpperBound(0)
                        Entries(i) = Entries(i) & Chr(31) & "0"
                    Next
                End If
            End If
        End If

        Return Entries
    End Function

    ''' <summary>
    ''' Tracks of the named playlist, first by query and otherwise by the plug-in's playlist-track
    ''' call. Fallback items use the track's string key when it is non-empty and its integer key
    ''' otherwise.
    ''' </summary>
    Public Function LibGetPlaylistTracks(ByVal Playlist_Name As String) As String()
        Dim Entries() As String = GetBasicMatch(eQRDataType.Track_Name, Playlist_Name, eQRDataType.Playlist)
        Dim i As Integer

        If Entries Is Nothing Then
            Dim pl As New Playlist_Entry
            Dim Tracks() As Lib_Entry
            pl.Playlist_Name = Playlist_Name
            Tracks = MusicClient.LibGetPlaylistTracks(pl)
            If Not (Tracks Is Nothing) Then
                If Tracks.Length > 0 Then
                    ReDim Entries(Tracks.GetUpperBound(0))
                    For i = 0 To Tracks.GetUpperBound(0)
                        Entries(i) = Tracks(i).Title & Chr(31) & If(Tracks(i).Key.sKey <> "", Tracks(i).Key.sKey, Tracks(i).Key.iKey.ToString)
                    Next
                End If
            End If
        End If

        Return Entries
    End Function

    ''' <summary>
    ''' Playlist names. Every fallback item carries the key 0, since only the name is taken from
    ''' each Playlist_Entry.
    ''' </summary>
    Public Function LibGetPlaylists() As String()
        Dim Entries() As String = GetBasicMatch(eQRDataType.Playlist)
        Dim i As Integer

        If Entries Is Nothing Then
            Dim PList() As Playlist_Entry
            PList = MusicClient.LibGetPlaylists(0)
            If Not (PList Is Nothing) Then
                If PList.Length > 0 Then
                    ReDim Entries(PList.GetUpperBound(0))
                    For i = 0 To PList.GetUpperBound(0)
                        Entries(i) = PList(i).Playlist_Name & Chr(31) & "0"
                    Next
                End If
            End If
        End If

        Return Entries
    End Function

	''' <summary>
	''' Builds one track_desc per entry of the current play list, fetching each entry's details with
	''' a separate LibGetEntry call, so a list of n tracks costs n + 1 plug-in calls. The key field
	''' follows the LibGetTracks rule: the string key if non-empty, else the integer key as text.
	''' </summary>
	Friend Function GetCurrentPlaylist() As track_desc()
		Dim Keys() As Lib_Entry_Key
		Dim Tracks() As track_desc
		Dim i As Integer
		Dim LibEntry As Lib_Entry

        Keys = MusicClient.CurrentPlayList()
        ReDim Tracks(Keys.GetUpperBound(0))
		For i = 0 To Keys.GetUpperBound(0)
			LibEntry = MusicClient.LibGetEntry(Keys(i))
            Tracks(i).album = LibEntry.Album
            Tracks(i).artist = LibEntry.Artist
            Tracks(i).length = LibEntry.LengthSeconds
            Tracks(i).name = LibEntry.Title
            Tracks(i).key = If(LibEntry.Key.sKey <> "", LibEntry.Key.sKey, LibEntry.Key.iKey.ToString)
		Next
		Return Tracks
	End Function


    ''' <summary>
    ''' Mute, shuffle and repeat properties read and write the plug-in directly on every access; the
    ''' Boolean fields declared above are not consulted.
    ''' </summary>
    Public Property PlayerMute() As mute_modes
        Get
            PlayerMute = MusicClient.Muted
        End Get
        Set(value As mute_modes)
            MusicClient.Mute(value)
        End Set
    End Property

    Public Property Shuffle() As shuffle_modes
        Get
            Shuffle = MusicClient.Shuffled
        End Get
        Set(value As shuffle_modes)
            MusicClient.Shuffle(value)
        End Set
    End Property

    Public Property Repeat() As repeat_modes
        Get
            Repeat = MusicClient.Repeating
        End Get
        Set(value As repeat_modes)
            MusicClient.Repeat(value)
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the plug-in's level; the setter sends value as an absolute level, not as a
    ''' step.
    ''' </summary>
    Public Property Volume() As Integer
        Get
            Volume = MusicClient.Volume
        End Get
        Set(value As Integer)
            MusicClient.AdjustVolume(value, eVolumeDirection.volume_absolute)
        End Set
    End Property

    Public Property PlayerPosition() As Integer
        Get
            ' Reads the position from the plug-in on each access.
            PlayerPosition = MusicClient.PlayerPosition
        End Get
        Set(value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Raw state as an Integer, which PlayIfPaused and PauseIfPlaying compare against
    ''' player_state_values.
    ''' </summary>
    Public ReadOnly Property PlayerState() As Integer
        Get
            Return MusicClient.State
        End Get
    End Property

    ''' <summary>
    ''' Fetches the currently playing entry on every read and stores its title in sCurrentTrack
    ''' before returning it. The field is only written here, so it holds the last value read.
    ''' </summary>
    Public ReadOnly Property CurrentTrack() As String
        Get
            Dim currentlyPlaying = MusicClient.CurrentlyPlaying()
            sCurrentTrack = currentlyPlaying.Title
            Return sCurrentTrack
        End Get
    End Property

	''' <summary>
	''' Returns the same title as CurrentTrack, through the same remote call.
	''' </summary>
	Public ReadOnly Property CurrentStreamTitle() As String
		Get
			Return CurrentTrack
		End Get
	End Property

	''' <summary>
	''' Each read makes two plug-in calls: CurrentlyPlaying for the key, then LibGetEntry for the
	''' full entry, whose Album is returned. CurrentArtist and CurrentAlbumArtPath follow the same
	''' pattern for Artist and Cover_path.
	''' </summary>
	Public ReadOnly Property CurrentAlbum() As String
        Get
            Dim currentlyPlaying = MusicClient.CurrentlyPlaying()
            Dim LibEntry As New Lib_Entry
            LibEntry = MusicClient.LibGetEntry(currentlyPlaying)
            sCurrentAlbum = LibEntry.Album
            Return sCurrentAlbum
        End Get
    End Property

    Public ReadOnly Property CurrentArtist() As String
        Get
            Dim currentlyPlaying = MusicClient.CurrentlyPlaying()
            Dim LibEntry As New Lib_Entry
            LibEntry = MusicClient.LibGetEntry(currentlyPlaying)
            sCurrentArtist = LibEntry.Artist
            Return sCurrentArtist
        End Get
    End Property

    Public ReadOnly Property CurrentAlbumArtPath() As String
        Get
            Dim currentlyPlaying = MusicClient.CurrentlyPlaying()
            Dim LibEntry As New Lib_Entry
            LibEntry = MusicClient.LibGetEntry(currentlyPlaying)
            sCurrentAlbumArtPath = LibEntry.Cover_path
            Return sCurrentAlbumArtPath
        End Get
    End Property

    ''' <summary>
    ''' Stores the plug-in reference that every other member uses. No connection is made here, so a
    ''' null plug only fails on the first call that goes through it.
    ''' </summary>
    Public Sub New(plug As IMediaAPI_HS)
		Try
			MusicClient = plug
		Catch ex As Exception

		End Try
    End Sub

End Class
End Namespace
