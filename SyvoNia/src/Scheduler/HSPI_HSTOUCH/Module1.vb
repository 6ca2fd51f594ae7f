' Serves music-player and RSS/weather data to connected touch clients, and pushes change messages
' to them. Get_Music_Plugs builds MusicPlugs and MusicAPIs from plugins that report the music
' capability. It wraps each one in a clsMusicAPIHold and starts a clsMusicTimers poller stored
' under the same "K<plug>_<api>" key. GetMusicAPI maps the fields of a client request to one of
' those holders, and pollers report detected changes through SomethingChanged, which broadcasts
' MUSICCHANGE lines. GetRSSData loads a feed, records each requested table/item in RSSItems and
' starts RSSWatchThreadProc on first use; that thread refetches feeds on an interval and
' broadcasts RSSDATACHANGE when a recorded value differs. Messages end with Chr(2), and fields
' inside them are separated by Chr(3), Chr(4) or Chr(5).
#Region "Imports"
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Collections.ObjectModel
Imports RssToolkit
Imports RssToolkit.Rss
Imports System.Web
Imports Scheduler

#End Region

Namespace Scheduler.HSPI_HSTOUCH
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True)>
    Public Module Module1
        ''' <summary>
        ''' Used as the source name in the WriteLog and WriteMon calls below.
        ''' </summary>
        Public Const IFACE_NAME As String = "HSTouch Server"
#Region "Globals"
        ' -------------- Begin globals

        Public ConnectionKeyNum As Integer = 1
        ''' <summary>
        ''' Holds the RssToolkit document most recently parsed by either GetRSSData or the watch
        ''' thread; both write it, so it reflects whichever ran last.
        ''' </summary>
        Private rssdoc As RssDocument
        ''' <summary>
        ''' Set once the missing-weather-key notice has been written, so FixURLPath shows it only
        ''' once until ClearAllRSSWatches resets it.
        ''' </summary>
        Private APIKeyWarningDisplayed As Boolean
        Public DeviceChangeCheck As Collections.SortedList = Collections.SortedList.Synchronized(New Collections.SortedList)

        ''' <summary>
        ''' Keyed "K&lt;n&gt;", where n counts music-capable plugins in the order Get_Music_Plugs
        ''' meets them; values are MusicPlug structures.
        ''' </summary>
        Public MusicPlugs As Collections.SortedList = Collections.SortedList.Synchronized(New Collections.SortedList)

        Public ThermPlugs As Collections.SortedList = Collections.SortedList.Synchronized(New Collections.SortedList)
        ''' <summary>
        ''' Keyed "K&lt;plug&gt;_&lt;api&gt;" with clsMusicAPIHold values; GetMusicAPI builds the
        ''' same key from client fields, and GetMusicAPIFromPlug scans the values.
        ''' </summary>
        Public MusicAPIs As Collections.SortedList = Collections.SortedList.Synchronized(New Collections.SortedList)

        Public ThermostatSubscriptions As Collections.SortedList = Collections.SortedList.Synchronized(New Collections.SortedList)
        Public ThermostatDataAr As New ArrayList

        Private last_time As Date = Now 'Current Date and Time
        Private rwl As ReaderWriterLock = New ReaderWriterLock
#End Region

#Region "Public Objects"

        ''' <summary>
        ''' Uses the same keys as MusicAPIs, with clsMusicTimers values. Get_Music_Plugs never
        ''' clears it, so it checks for an existing key before adding a timer.
        ''' </summary>
        Public MusicTimers As Collections.SortedList = Collections.SortedList.Synchronized(New Collections.SortedList)

        ''' <summary>
        ''' Keyed by feed URL, after any switch to the alternate path in GetRSSData, with RSSItem
        ''' values; GetRSSData adds to it and the watch thread reads it.
        ''' </summary>
        Private RSSItems As Collections.SortedList = Collections.SortedList.Synchronized(New Collections.SortedList)
        ''' <summary>
        ''' Created and started on the first GetRSSData call and never reset to Nothing, so at most
        ''' one watch thread is started.
        ''' </summary>
        Private RSSWatchThread As Threading.Thread = Nothing

#End Region

#Region "Structure Object Definitions"

        ''' <summary>
        ''' Values read from PlayerState and compared in Do_Info_Check. When that read throws, 0 is
        ''' used, which is none of these members.
        ''' </summary>
        <Serializable()>
        Public Enum player_state_values
            playing = 1
            stopped = 2
            paused = 3
            forwarding = 4
            rewinding = 5
        End Enum

        ''' <summary>
        ''' Uses the same numbers 1 to 4 as MediaUncommon_player_status_change.
        ''' </summary>
        <Serializable()>
        Public Enum player_status_change
            SongChanged = 1
            PlayStatusChanged = 2
            PlayList = 3
            Library = 4
        End Enum

        <Serializable()>
        Public Enum player_selections
            Track = 1
            Album = 2
            Artist = 3
            Album_Track = 4
            Artist_Track = 5
            Artist_Album = 6
            Artist_Album_Track = 7
            Playlist = 8
            Playlist_Track = 9
            Genre = 10
            All_Tracks = 11
            URL = 12
            Unknown_Nothing = 0
        End Enum

        <Serializable()>
        Public Enum player_control_values
            player_play = 1
            player_stop = 2
            player_pause = 3
            player_unpause = 4
            player_volume_up = 5
            player_volume_down = 6
            player_next = 7
            player_prev = 8
            player_mute = 9
            player_unmute = 10
            player_enable_visuals = 11
            player_hide_video = 12
            player_enable_fullscreen_visuals = 13
            player_disable_fullscreen_visuals = 14
            player_disable_visuals = 15
        End Enum

        ''' <summary>
        ''' Each value is the code that SomethingChanged sends as the last MUSICCHANGE field:
        ''' SongChanged 1, PlayStatusChanged 2, PlayList 3, Volume 5. Library has no branch there,
        ''' so it produces no message.
        ''' </summary>
        Public Enum MediaUncommon_player_status_change
            SongChanged = 1
            PlayStatusChanged = 2
            PlayList = 3
            Library = 4
            Volume = 5
        End Enum

        <Serializable()>
        Public Structure lib_cache_entry
            Public artist As String
            Public album As String
            Public track_name As String
            Public genre As String
            Public index As Integer
            Public kind As String
            Public playlist_tracks As Collection
            Public URL As String
            Public length As String
            Public key As String
            Public track_number As Integer
            Public source As Integer
        End Structure

        ''' <summary>
        ''' One entry per music-capable plugin in MusicPlugs. PI holds the plugin holder object;
        ''' PINum is its 1-based position among music plugins and matches the number in its key.
        ''' </summary>
        Public Structure MusicPlug
            Public Name As String
            Public PI As Object
            Public MZone As Object
            Public PINum As Integer
        End Structure

        Public Structure ThermostatInfo
            Public KeyValue As String
            Public PluginName As String
            Public ThermostatNumber As Integer
            Public SensorNumber As Integer
            Public CurrentTemp As Double
            Public HeatSet As Double
            Public CoolSet As Double
            Public ModeSet As Integer
            Public FanMode As Integer
            Public HoldMode As Integer
            Public CurrentMode As Integer
            Public CurrentFan As Integer
            Public IsOperating As Boolean
        End Structure

        Public Structure ThermostatSubscriptionItem
            Public KeyValue As String
            Public ConnectionID As IPEndPoint
            Public PluginName As String
            Public ThermostatNumber As Integer
            Public SensorNumber As Integer
        End Structure

#End Region

#Region "Classes"
        <Serializable()>
        Public Class LastMusic
            Public Album As String = ""
            Public Artist As String = ""
            Public Track As String = ""
            Public Genre As String = ""
            Public Playlist As String = ""
            Public iMode As Integer
            Public WasPlaying As Boolean = False
        End Class

        ''' <summary>
        ''' One entry in a player's current playlist. Get_CurrentPlaylist joins name, artist, album
        ''' and length with Chr(5); key is not part of that text.
        ''' </summary>
        <Serializable()>
        Public Class track_desc

#Region "Constructors"

            Public Sub New()

            End Sub

#End Region

            Public name As String
            Public key As String
            Public artist As String
            Public album As String
            Public length As String
        End Class

        ''' <summary>
        ''' Wraps one MusicAPI with the plugin name and numbers it came from, plus cached lists with
        ''' cursor indexes. Every list array is Nothing until its Set_ property is assigned, so the
        ''' SizeOf_ getters and Set_Index_ setters throw before then.
        ''' </summary>
        Public Class clsMusicAPIHold
            Public APIName As String = ""
            Public API As MusicAPI = Nothing
            Public PIName As String = ""
            Public PINum As Integer
            Public APINum As Integer

#Region "Private Variables"

            ''' <summary>
            ''' Page size for Get_CurrentPlaylist: how many positions past the index a window
            ''' reaches. The constructor sets 50.
            ''' </summary>
            Dim mvarIndex_Jumps As Integer 'local copy

            Dim mvarList_CurrentPlaylist() As track_desc 'local copy
            Dim mvarIndex_CurrentPlaylist As Integer 'local copy

            Dim mvarList_Playlists() As String 'local copy
            Dim mvarIndex_Playlists As Integer 'local copy

            Dim mvarList_Artists() As String 'local copy
            Dim mvarIndex_Artists As Integer 'local copy

            Dim mvarList_Albums() As String 'local copy
            Dim mvarIndex_Albums As Integer 'local copy

            Dim mvarList_Tracks() As String 'local copy
            Dim mvarIndex_Tracks As Integer 'local copy

            Dim mvarList_Genres() As String 'local copy
            Dim mvarIndex_Genres As Integer 'local copy

            Dim mvarLibraryUpdate As DateTime = DateTime.MinValue

#End Region

            ''' <summary>
            ''' Values below 10 are ignored, so the page size can never fall below 10 through this
            ''' setter.
            ''' </summary>
            Public WriteOnly Property Set_Jumps() As Integer
                Set(ByVal value As Integer)
                    If value >= 10 Then mvarIndex_Jumps = (value)
                End Set
            End Property


            Public ReadOnly Property Jump() As Integer
                Get
                    Jump = mvarIndex_Jumps
                End Get
            End Property

            ''' <summary>
            ''' Values outside 0 to the last index of the current playlist are ignored and the
            ''' previous cursor is kept. For a 20-entry list, 25 is dropped and 19 is accepted.
            ''' </summary>
            Public WriteOnly Property Set_Index_CurrentPlaylist() As Integer
                Set(ByVal value As Integer)
                    If value >= 0 AndAlso value <= UBound(mvarList_CurrentPlaylist) Then mvarIndex_CurrentPlaylist = (value)
                End Set
            End Property


            Public WriteOnly Property Set_CurrentPlaylist() As track_desc()
                Set(ByVal value As track_desc())
                    ' Stores the caller's array reference itself; later changes to that array show
                    ' up here.
                    mvarList_CurrentPlaylist = value
                End Set
            End Property

            ''' <summary>
            ''' Returns a window around index, which defaults to the stored cursor and is clamped to
            ''' the last entry. A negative Direction takes entries from index-Jump up to index; any
            ''' other value takes entries from index to index+Jump. Both ends are clamped to the
            ''' list bounds. Each entry reads "name Chr(5) artist Chr(5) album Chr(5) length Chr(5)
            ''' position", where position is the entry's place in the full list.
            ''' </summary>
            Public Function Get_CurrentPlaylist(ByVal Direction As Integer, Optional ByVal index As Integer = -1) As String()

                ' Reading Length throws while no playlist has been set.
                Dim top_index As Integer = mvarList_CurrentPlaylist.Length - 1
                Dim mytrack As track_desc
                Dim rettrack() As String = Nothing
                Dim start As Integer
                Dim ending As Integer = 0

                'No sense in traversing fewer than two items
                If top_index < 1 Then
                    ' Lists of zero or one entry return Nothing, not an empty array.
                    Get_CurrentPlaylist = rettrack
                    Exit Function
                End If

                If index < 0 Then
                    index = mvarIndex_CurrentPlaylist
                ElseIf index > top_index Then
                    index = top_index
                End If

                If Direction < 0 Then  'We are moving down the list
                    ' Example: index 30, Jump 50, Direction -1 gives ending -20, clamped to 0, so
                    ' positions 0 to 30 are returned.
                    ending = index - mvarIndex_Jumps
                    If ending < 0 Then ending = 0
                    start = ending
                    top_index = index
                Else    'We are moving up the list
                    ' Example: 100 entries, index 80, Jump 50 gives ending 130, clamped to 99, so
                    ' positions 80 to 99 are returned.
                    ending = index + mvarIndex_Jumps
                    If ending > top_index Then ending = top_index
                    start = index
                    top_index = ending

                End If

                ' Abs(index-ending)+1 is used as the upper bound, so the array has one slot more
                ' than the number of positions the loop fills. With index 80 and ending 99 it has
                ' 21 slots; slots 0 to 19 are filled and the final slot stays Nothing.
                ReDim rettrack(System.Math.Abs(index - ending) + 1)

                Dim i As Integer
                Dim k As Integer = 0
                For i = start To top_index
                    Try
                        mytrack = mvarList_CurrentPlaylist(i)
                        rettrack(k) = mytrack.name & Chr(5) & mytrack.artist & Chr(5) & mytrack.album & Chr(5) & mytrack.length & Chr(5) & i.ToString
                    Catch ex As Exception
                        ' An entry that is Nothing throws on .name and becomes "", which keeps
                        ' later slots aligned with their positions.
                        rettrack(k) = ""
                    End Try
                    k = k + 1
                Next

                Return rettrack
            End Function


            Public ReadOnly Property SizeOf_CurrentPlaylist() As Integer
                Get
                    ' Throws while no playlist has been set; Do_Info_Check catches that and treats
                    ' the cached length as -1.
                    SizeOf_CurrentPlaylist = mvarList_CurrentPlaylist.Length()
                End Get
            End Property


            Public WriteOnly Property Set_Index_Playlists() As Integer
                Set(ByVal value As Integer)
                    If value >= 0 AndAlso value <= UBound(mvarList_Playlists) Then mvarIndex_Playlists = (value)
                End Set
            End Property


            Public WriteOnly Property Set_Playlists() As String()
                Set(ByVal value As String())
                    mvarList_Playlists = value
                End Set
            End Property

            Public Function Get_Playlists() As String()
                ' Returns the stored array itself, not a copy, so callers share it with this
                ' holder.
                Return mvarList_Playlists
            End Function

            Public ReadOnly Property SizeOf_Playlists() As Integer
                Get
                    SizeOf_Playlists = mvarList_Playlists.Length()
                End Get
            End Property


            Public WriteOnly Property Set_Index_Artists() As Integer
                Set(ByVal value As Integer)
                    If value >= 0 AndAlso value <= UBound(mvarList_Artists) Then mvarIndex_Artists = (value)
                End Set
            End Property


            Public WriteOnly Property Set_Artists() As String()
                Set(ByVal value As String())
                    mvarList_Artists = value
                End Set
            End Property

            Public Function Get_Artists() As String()
                Return mvarList_Artists
            End Function

            Public ReadOnly Property SizeOf_Artists() As Integer
                Get
                    SizeOf_Artists = mvarList_Artists.Length()
                End Get
            End Property


            Public WriteOnly Property Set_Index_Albums() As Integer
                Set(ByVal value As Integer)
                    If value >= 0 AndAlso value <= UBound(mvarList_Albums) Then mvarIndex_Albums = (value)
                End Set
            End Property


            Public WriteOnly Property Set_Albums() As String()
                Set(ByVal value As String())
                    mvarList_Albums = value
                End Set
            End Property

            Public Function Get_Albums() As String()
                Return mvarList_Albums
            End Function

            Public ReadOnly Property SizeOf_Albums() As Integer
                Get
                    SizeOf_Albums = mvarList_Albums.Length()
                End Get
            End Property


            Public WriteOnly Property Set_Index_Tracks() As Integer
                Set(ByVal value As Integer)
                    If value >= 0 AndAlso value <= UBound(mvarList_Tracks) Then mvarIndex_Tracks = (value)
                End Set
            End Property


            Public WriteOnly Property Set_Tracks() As String()
                Set(ByVal value As String())
                    mvarList_Tracks = value
                End Set
            End Property

            Public Function Get_Tracks() As String()
                Return mvarList_Tracks
            End Function

            Public ReadOnly Property SizeOf_Tracks() As Integer
                Get
                    SizeOf_Tracks = mvarList_Tracks.Length()
                End Get
            End Property
            Public WriteOnly Property Set_Index_Genre() As Integer
                Set(ByVal value As Integer)
                    If value >= 0 AndAlso value <= UBound(mvarList_Genres) Then mvarIndex_Genres = (value)
                End Set
            End Property


            Public WriteOnly Property Set_Genre() As String()
                Set(ByVal value As String())
                    mvarList_Genres = value
                End Set
            End Property

            Public Function Get_Genre() As String()
                Return mvarList_Genres
            End Function

            Public ReadOnly Property SizeOf_Genres() As Integer
                Get
                    SizeOf_Genres = mvarList_Genres.Length()
                End Get
            End Property

            Sub New()
                ' Default page size. Callers can raise it, or lower it to no less than 10, through
                ' Set_Jumps.
                mvarIndex_Jumps = 50
            End Sub

            ''' <summary>
            ''' Broadcasts "MUSICCHANGE|&lt;PIName&gt;|&lt;APINum&gt;|&lt;code&gt;" followed by
            ''' Chr(2) through HST_Server.SendToClients. Send errors are swallowed, so a poll pass
            ''' never stops on a failed broadcast.
            ''' </summary>
            Public Sub SomethingChanged(ByVal ChangeType As MediaUncommon_player_status_change)
                If ChangeType = MediaUncommon_player_status_change.PlayStatusChanged Then
                    Try
                        HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|2" & Chr(2))
                    Catch ex As Exception

                    End Try
                ElseIf ChangeType = MediaUncommon_player_status_change.SongChanged Then
                    Try
                        HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|1" & Chr(2))
                    Catch ex As Exception

                    End Try
                ElseIf ChangeType = MediaUncommon_player_status_change.PlayList Then
                    Try
                        HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|3" & Chr(2))
                    Catch ex As Exception

                    End Try
                ElseIf ChangeType = MediaUncommon_player_status_change.Volume Then
                    Try
                        HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|5" & Chr(2))
                    Catch ex As Exception
                    End Try
                End If

            End Sub
        End Class


        ''' <summary>
        ''' Holds a one-shot 1.5-second timer for one music API. When the plugin does not notify on
        ''' its own, the timer polls the player and raises change messages; Get_Music_Plugs creates
        ''' each instance, stores it in MusicTimers and starts it.
        ''' </summary>
        Class clsMusicTimers
            Public MusicAPIHold As clsMusicAPIHold
            Public WithEvents MTimer As Timers.Timer

            ''' <summary>
            ''' When True, the elapsed handler skips polling but still re-arms the timer, so the
            ''' object stays idle rather than stopping.
            ''' </summary>
            Public SupportsNotify As Boolean

            Private _CurrentState As player_state_values
            Private _CurrentArtist As String
            Private _CurrentAlbum As String
            Private _CurrentTrack As String
            Private _CurrentVolume As Integer

            Private track_index_timer As Integer
            Private last_player_position As Integer

            Sub New(ByRef WhichMusic As clsMusicAPIHold)

                ' When WhichMusic or its API is Nothing, the object is left with no timer and no
                ' holder. Get_Music_Plugs only constructs it after API has been set.
                If WhichMusic Is Nothing Then Exit Sub
                If WhichMusic.API Is Nothing Then Exit Sub

                MTimer = New Timers.Timer
                MTimer.Enabled = False
                MTimer.Interval = 1500
                ' With AutoReset off, each Elapsed fires once, and the handler re-arms only after
                ' its work ends. Polls therefore never overlap, even when a pass takes longer than
                ' the interval.
                MTimer.AutoReset = False

                MusicAPIHold = WhichMusic
            End Sub

            ''' <summary>
            ''' Forwards a change to the holder's SomethingChanged, but only while both the holder
            ''' and its API exist.
            ''' </summary>
            Private Sub PlayChanged_Local(ByVal Change_Type As MediaUncommon_player_status_change)
                If MusicAPIHold Is Nothing Then
                    Exit Sub
                ElseIf MusicAPIHold.API Is Nothing Then
                    Exit Sub
                End If

                MusicAPIHold.SomethingChanged(Change_Type)
            End Sub

            ''' <summary>
            ''' Stops the timer, runs at most one poll, then restarts it, leaving a 1.5-second gap
            ''' after each pass. Any exception from polling is dropped so the cycle keeps going.
            ''' </summary>
            Private Sub MTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles MTimer.Elapsed

                MTimer.Stop()

                MTimer.Enabled = False

                Try

                    If SupportsNotify = False Then
                        Do_Info_Check()
                    End If

                Catch ex As Exception

                End Try

                MTimer.Enabled = True

                MTimer.Start()
            End Sub

            ''' <summary>
            ''' Reads play state, track, playlist, artist, album and volume from the API, updating
            ''' each cached value and notifying clients. A play-state change is always reported. Of
            ''' the other changes, only the first one found in a pass is reported, because retval
            ''' blocks the rest, but every cached value is still updated.
            ''' </summary>
            Public Sub Do_Info_Check()
                ' Without an API the cache resets to stopped with empty text, and no notification
                ' is sent.
                If MusicAPIHold Is Nothing OrElse MusicAPIHold.API Is Nothing Then
                    _CurrentArtist = ""
                    _CurrentAlbum = ""
                    _CurrentTrack = ""
                    _CurrentState = player_state_values.stopped
                    Exit Sub
                End If

                Dim mystate As player_state_values = 0
                Dim myartist As String = ""
                Dim myalbum As String = ""
                Dim mytrack As String = ""
                Dim mycurrent_playlist() As track_desc = Nothing
                Dim mypl_len As Integer
                Dim mypl_len2 As Integer

                Dim myVol As Integer
                Dim retval As Boolean

                Try
                    mystate = MusicAPIHold.API.PlayerState
                Catch ex As Exception
                    ' A failed read gives 0, which differs from any stored named state and
                    ' therefore reports a play-status change.
                    mystate = 0
                End Try

                If mystate <> _CurrentState Then
                    _CurrentState = mystate
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.PlayStatusChanged)
                    Catch ex As Exception

                    End Try
                End If

                Try
                    mytrack = MusicAPIHold.API.CurrentTrack
                Catch ex As Exception
                    mytrack = ""
                End Try
                If mytrack Is Nothing Then mytrack = ""

                ' A blank track name falls back to CurrentStreamTitle; a failure there also gives
                ' "".
                If mytrack.Trim = "" Then
                    Try
                        mytrack = MusicAPIHold.API.CurrentStreamTitle
                    Catch ex As Exception
                        mytrack = ""
                    End Try
                End If
                retval = False

                ' VB string comparison treats Nothing as "", so a Nothing stream title after an
                ' empty track is not a change.
                If mytrack <> _CurrentTrack Then
                    _CurrentTrack = mytrack
                    Try
                        PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                        retval = True
                    Catch ex As Exception

                    End Try
                End If

                'Now, we go down one more level
                Try
                    ' Fetches the current playlist from the API; a failed read leaves Nothing.
                    mycurrent_playlist = MusicAPIHold.API.GetCurrentPlaylist
                Catch ex As Exception
                    mycurrent_playlist = Nothing
                End Try

                Try
                    ' Changes are detected by length only. Example: cached 10 entries, API now
                    ' returns 12, so the lengths differ and the new list is stored. UBound on
                    ' Nothing throws, giving -1, and the cached size getter also gives -1 when
                    ' nothing is stored. So an unavailable list on both sides stores nothing.
                    mypl_len = UBound(mycurrent_playlist) + 1
                Catch ex As Exception
                    mypl_len = -1
                End Try
                Try
                    mypl_len2 = MusicAPIHold.SizeOf_CurrentPlaylist
                Catch ex As Exception
                    mypl_len2 = -1
                End Try

                If mypl_len <> mypl_len2 Then
                    MusicAPIHold.Set_CurrentPlaylist = mycurrent_playlist
                    ' The playlist change is reported only if no song change was already sent in
                    ' this pass.
                    If retval = False Then
                        Try
                            PlayChanged_Local(MediaUncommon_player_status_change.PlayList)
                            retval = True
                        Catch ex As Exception

                        End Try
                    End If
                End If

                Try
                    myartist = MusicAPIHold.API.CurrentArtist
                Catch ex As Exception
                    myartist = ""
                End Try
                ' Artist and album changes use the same SongChanged code as track changes.
                If myartist <> _CurrentArtist Then
                    _CurrentArtist = myartist
                    If retval = False Then
                        Try
                            PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                            retval = True
                        Catch ex As Exception

                        End Try
                    End If
                End If

                Try
                    myalbum = MusicAPIHold.API.CurrentAlbum
                Catch ex As Exception
                    myalbum = ""
                End Try
                If myalbum <> _CurrentAlbum Then
                    _CurrentAlbum = myalbum
                    If retval = False Then
                        Try
                            PlayChanged_Local(MediaUncommon_player_status_change.SongChanged)
                            retval = True
                        Catch ex As Exception

                        End Try
                    End If
                End If

                Try
                    myVol = MusicAPIHold.API.Volume
                Catch ex As Exception
                    ' A failed read gives 0. After a nonzero volume, that counts as a change and
                    ' updates the cache.
                    myVol = 0
                End Try


                If myVol <> _CurrentVolume Then
                    _CurrentVolume = myVol

                    If retval = False Then
                        Try
                            PlayChanged_Local(MediaUncommon_player_status_change.Volume)
                            retval = True
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End Sub
        End Class

        ''' <summary>
        ''' One watched value of a feed. Value holds the last raw, not HTML-decoded, text returned
        ''' by FindRSSItem for Table and Item.
        ''' </summary>
        Private Class RSSWatchItem
            Public Table As String
            Public Item As String
            Public Value As String
        End Class

        ''' <summary>
        ''' One feed URL with its credentials and the parser that first succeeded on it.
        ''' RSSWatchItems is keyed "&lt;table&gt; &lt;item&gt;" with a single space.
        ''' </summary>
        Private Class RSSItem
            Public use_toolkit As Boolean = False
            Public use_rssparser As Boolean = False
            Public url As String = ""
            Public user As String = ""
            Public pass As String = ""
            Public RSSWatchItems As Collections.SortedList = Collections.SortedList.Synchronized(New Collections.SortedList)
        End Class

        Class MyDateObject
            Public MyDate As Date
        End Class
#End Region

#Region "Public Functions"

        ''' <summary>
        ''' Tries the per-user enumerator first and falls back to the general one when that call
        ''' throws. Returns Nothing if both throw.
        ''' </summary>
        Public Function GetDeviceEnumerator(user As String) As Classes.clsDeviceEnumeration

            Try
                Return SyvoNia.Global_Vars2.hsiface.GetDeviceEnumeratorUser(user)
            Catch ex As Exception

            End Try

            Try
                Return SyvoNia.Global_Vars2.hsiface.GetDeviceEnumerator
            Catch ex As Exception

            End Try
            Return Nothing

        End Function

        ''' <summary>
        ''' Writes only when gDebugHSTouch is set. The timestamp uses a 12-hour clock with four
        ''' fractional-second digits, and each line ends with CRLF; errors while logging are
        ''' dropped.
        ''' </summary>
        Public Sub WriteDebug(ByVal txt As String)
            If String.IsNullOrEmpty(txt) Then txt = ""
            Dim txt2 As String = Format(Now, "hh:mm:ss:ffff") & " ~ " & txt & vbCrLf
            Try
                If SyvoNia.Global_Vars.gDebugHSTouch Then SyvoNia.Global_Utils.WriteMon("HSTouch Server Debug", txt2, "", 0, "HubServer", 0, True, 0, 0)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Returns -1 for Nothing, blank or non-numeric text, so an input of "-1" cannot be told
        ''' apart from bad input. Val yields a Double that is rounded when stored in an Integer, so
        ''' "3.7" gives 4.
        ''' </summary>
        Friend Function GetStringNumber(ByVal sIn As String) As Integer
            Dim retval As Integer = -1
            If sIn Is Nothing Then Return -1
            If sIn.Trim = "" Then Return -1
            If Not IsNumeric(sIn) Then Return -1
            Try
                retval = Val(sIn.Trim)
            Catch ex As Exception
                retval = -1
            End Try
            Return retval
        End Function

        ''' <summary>
        ''' Uses the same rules as GetStringNumber but keeps fractions, so "3.7" gives 3.7; bad
        ''' input and "-1" both give -1.
        ''' </summary>
        Friend Function GetStringDouble(ByVal sIn As String) As Double
            Dim retval As Double = -1
            If sIn Is Nothing Then Return -1
            If sIn.Trim = "" Then Return -1
            If Not IsNumeric(sIn) Then Return -1
            Try
                retval = Val(sIn.Trim)
            Catch ex As Exception
                retval = -1
            End Try
            Return retval
        End Function

        ''' <summary>
        ''' Lists the file names, without folders, of files with the five script extensions directly
        ''' inside the scripts folder under the executable path. The names are joined by Chr(3). An
        ''' unreadable folder, no matches or any error gives "".
        ''' </summary>
        Friend Function GetScripts() As String
            Dim scriptdirs As ReadOnlyCollection(Of String) = Nothing

            Dim extens(4) As String
            extens(0) = "*.vb"
            extens(1) = "*.vbs"
            extens(2) = "*.txt"
            extens(3) = "*.js"
            extens(4) = "*.cs"

            Console.WriteLine("GetScripts")
            Try
                Try
                    ' A failed GetFiles leaves scriptdirs Nothing, which is treated below as no
                    ' files.
                    scriptdirs = Global.My.Computer.FileSystem.GetFiles(Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\scripts\"), FileIO.SearchOption.SearchTopLevelOnly, extens)
                Catch ex As Exception

                End Try

                Dim retlist As New List(Of String)

                If Not scriptdirs Is Nothing Then
                    If scriptdirs.Count > 0 Then
                        For Each scriptfile As String In scriptdirs
                            If Not scriptfile Is Nothing Then
                                If scriptfile.Trim <> "" Then
                                    Try
                                        scriptfile = Path.GetFileName(scriptfile)
                                        retlist.Add(scriptfile)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If

                        Next
                    End If
                End If

                If retlist.Count = 0 Then Return ""

                Return (Join(retlist.ToArray, Chr(3)))

            Catch ex As Exception
                Console.WriteLine("Error getting HS scripts: " & ex.Message)
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Rebuilds MusicPlugs and MusicAPIs from the plugin list. Plugins are numbered 1, 2, 3 in
        ''' IOobjs order, counting only music-capable ones, so a number can shift when other plugins
        ''' come or go. Example: if only the second and fourth plugins report music, they become K1
        ''' with K1_1 and K2 with K2_1.
        ''' </summary>
        Friend Sub Get_Music_Plugs()
            ' A list that is Nothing is replaced by a plain SortedList without the Synchronized
            ' wrapper.
            If MusicPlugs Is Nothing Then MusicPlugs = New Collections.SortedList
            If MusicAPIs Is Nothing Then MusicAPIs = New Collections.SortedList
            MusicAPIs.Clear()
            MusicPlugs.Clear()

            Try
                Dim capab As Integer
                Dim pi_num As Integer = 0, i As Integer
                Dim pi_str As String = ""
                For i = 0 To IOobjs.Count - 1
                    Dim mypi As Scheduler.AbstractPluginHolder
                    Try
                        mypi = IOobjs.Values(i)
                    Catch ex As Exception
                        Continue For
                    End Try
                    If Not mypi Is Nothing Then
                        Try
                            capab = mypi.LoadCapabilities
                        Catch ex As Exception
                            capab = 0
                            ' A plugin whose capabilities cannot be read is logged and treated as
                            ' having none, so it is skipped.
                            SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch ServerWarning", "HSTouch had an Error retrieving the capabilities for a media plugin with Error =  " & ex.Message)
                        End Try
                        ' Bitmask test: a plugin is handled only when its capability bits include
                        ' CA_MUSIC.
                        If (capab And Util.CA_MUSIC) = Util.CA_MUSIC Then
                            pi_num += 1
                            Dim mymus As New MusicPlug
                            Try
                                pi_str = mypi.PluginName
                                ' The name becomes "plugin:instance" when an instance is set.
                                ' GetMusicAPIFromPlug compares against this full string.
                                If mypi.InstanceName <> "" Then pi_str = pi_str & ":" & mypi.InstanceName
                            Catch ex As Exception
                                pi_str = ""
                            End Try
                            SyvoNia.Global_Vars2.hsiface.WriteLog(IFACE_NAME, "Found music plugin: " & pi_str)
                            mymus.Name = pi_str
                            mymus.PINum = pi_num
                            mymus.PI = mypi
                            MusicPlugs.Add("K" & pi_num.ToString, mymus)


                            Dim mnum As Integer = 0
                            Dim mymusic As MusicAPI = Nothing
                            Dim numMusic As Integer = 0
                            Try
                                ' numMusic is always 1 here, so each music plugin gets exactly one
                                ' API, numbered 1.
                                numMusic = 1
                            Catch ex As Exception
                                numMusic = 0
                            End Try
                            If Not numMusic <= 0 Then

                                For mnum = 1 To numMusic
                                    Dim mycap As New clsMusicAPIHold
                                    Dim myPlugName As String
                                    Dim myInst As String
                                    Try
                                        If mymus.Name.Contains(":") Then
                                            myPlugName = mymus.Name.Split(":"c)(0)
                                            myInst = mymus.Name.Split(":"c)(1)
                                        End If
                                        ' The MusicAPI wraps the plugin's interface object; if
                                        ' building it throws, this plugin gets no API entry.
                                        mymusic = New MusicAPI(mypi.GetInterface)
                                    Catch ex As Exception
                                        mymusic = Nothing
                                    End Try
                                    If Not mymusic Is Nothing Then
                                        Try
                                            mycap.API = mymusic
                                        Catch ex As Exception
                                            SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Error", "Exception loading music plug-in: " & ex.Message)
                                            Continue For
                                        End Try
                                        ' The key format "K<plug>_<api>" must match the key
                                        ' GetMusicAPI builds from client fields.
                                        Dim MusicString As String = "K" & pi_num.ToString & "_" & mnum.ToString
                                        mycap.APINum = mnum
                                        ' APIName and PIName both carry the display name, so
                                        ' MUSICCHANGE messages and GetMusicAPIFromPlug use the
                                        ' same text.
                                        mycap.APIName = pi_str
                                        mycap.PINum = pi_num
                                        mycap.PIName = pi_str

                                        MusicAPIs.Add(MusicString, mycap)
                                        WriteDebug("Adding music API: " & MusicString)

                                        Try
                                            ' An existing key means a timer from an earlier
                                            ' rebuild; it is removed from the list and replaced by
                                            ' one bound to the new holder. In this branch
                                            ' SupportsNotify stays False, so the new timer always
                                            ' polls.
                                            If MusicTimers.ContainsKey(MusicString) Then
                                                Dim tt As New clsMusicTimers(mycap)
                                                Try
                                                    MusicTimers.Remove(MusicString)
                                                Catch ex As Exception

                                                End Try

                                                Try
                                                    MusicTimers.Add(MusicString, tt)
                                                Catch ex As Exception

                                                End Try
                                                tt.MTimer.Interval = 1500
                                                tt.MTimer.Enabled = True
                                                tt.MTimer.Start()
                                            Else
                                                ' For a new key, a plugin that raises generic
                                                ' callbacks gets a timer that re-arms without
                                                ' polling.
                                                Dim DoesNotify As Boolean = False
                                                Try
                                                    DoesNotify = mypi.RaisesGenericCallbacks()
                                                Catch ex As Exception
                                                    DoesNotify = False
                                                End Try

                                                Dim tt As New clsMusicTimers(mycap)
                                                tt.SupportsNotify = DoesNotify
                                                Try

                                                    MusicTimers.Add(MusicString, tt)
                                                Catch ex As Exception

                                                End Try
                                                tt.MTimer.Interval = 1500
                                                tt.MTimer.Enabled = True
                                                tt.MTimer.Start()
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    End If
                                Next
                            End If

                        End If
                    End If
                Next
            Catch ex As Exception
                SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "Could not enumerate Music API instances: " & ex.Message)
            End Try

        End Sub

        Friend Function GetMusicAPIFromPlug(ByVal APINum As Integer, ByVal APIName As String) As clsMusicAPIHold
            ' GetMusicAPIFromPlug
            ' For a given APINumber and APIName, return the clsMusicAPIHold associated with the API object. Return nothing if none, or on error
            Dim myapihold As clsMusicAPIHold = Nothing
            Dim i As Integer
            ' Linear scan. The number must match exactly, while the name is compared trimmed and
            ' case-insensitive.
            For i = 0 To MusicAPIs.Count - 1
                myapihold = MusicAPIs.GetByIndex(i)
                If Not myapihold Is Nothing Then
                    If myapihold.APINum = APINum And myapihold.APIName.Trim.ToLower = APIName.Trim.ToLower Then
                        Return myapihold
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' parts(0) is the plug number and parts(1) the API number; on success MMAPI is the
        ''' MusicAPIs entry "K&lt;plug&gt;_&lt;api&gt;". Most failures send "&lt;ID&gt;|-999|ERROR"
        ''' plus Chr(2) to the sender and leave MMAPI Nothing. An unknown plug number with any APIs
        ''' loaded instead falls back silently to the first API.
        ''' </summary>
        Friend Sub GetMusicAPI(ByRef parts() As String, ByRef sender As ClientConnection, ByVal ID As Integer, ByRef MMAPI As clsMusicAPIHold)

            MMAPI = Nothing
            If parts Is Nothing Then
                Exit Sub
            End If
            If parts.Length < 2 Then
                Exit Sub
            End If

            Dim PlugNum As Integer
            Dim PlugInst As Integer
            Dim MyMusicPlug As MusicPlug

            ' An empty MusicAPIs triggers a full rebuild before the lookup.
            If MusicAPIs.Count = 0 Then Get_Music_Plugs()

            Try
                PlugNum = GetStringNumber(parts(0))
                If PlugNum < 0 Then
                    sender.SendData(ID & "|-999|ERROR" & Chr(2))
                    SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a bad Plug ID: " & PlugNum.ToString)
                    Exit Sub
                End If

                MyMusicPlug.PI = Nothing

                Try
                    ' SortedList returns Nothing for a missing key, which becomes a MusicPlug
                    ' whose PI is Nothing rather than an exception.
                    MyMusicPlug = MusicPlugs.Item("K" & PlugNum.ToString)
                Catch ex As Exception
                    MyMusicPlug = New MusicPlug
                End Try

                If MyMusicPlug.PI Is Nothing Then
                    If MusicAPIs.Count > 0 Then
                        ' Fallback is the entry at index 0 in MusicAPIs key order.
                        MMAPI = MusicAPIs.GetByIndex(0)
                        Exit Sub
                    Else
                        sender.SendData(ID & "|-999|ERROR" & Chr(2))
                        SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a Plug ID " & PlugNum.ToString & ", which did not match a Plug-In instance.")
                        Exit Sub
                    End If
                End If

                PlugInst = GetStringNumber(parts(1))
                ' API numbers start at 1, so 0, negatives and non-numbers are rejected.
                If PlugInst < 1 Then
                    sender.SendData(ID & "|-999|ERROR" & Chr(2))
                    SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a bad Player ID: " & PlugInst.ToString)
                    Exit Sub
                End If

                MMAPI = Nothing
                Try
                    MMAPI = MusicAPIs.Item("K" & PlugNum.ToString & "_" & PlugInst.ToString)
                Catch ex As Exception
                    MMAPI = Nothing
                End Try

                ' The error reply is sent when no holder exists for the key or the holder has no
                ' API.
                If MMAPI Is Nothing OrElse MMAPI.API Is Nothing Then
                    sender.SendData(ID & "|-999|ERROR" & Chr(2))
                    SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Warning", "PlayerStatus called with a Player ID " & PlugNum.ToString & ", which did not match a MusicAPI instance.")
                End If

                Exit Sub

            Catch ex As Exception
                SyvoNia.Global_Vars2.hsiface.WriteLog("HSTouch Server Error", "Exception in GetMusicAPI:" & ex.Message)
                MMAPI = Nothing
                Exit Sub
            End Try

        End Sub

        ''' <summary>
        ''' Sorts and de-duplicates through a SortedList keyed by the values. Example:
        ''' {"b","a","b","c"} becomes {"a","b","c"}. Nothing input returns Nothing.
        ''' </summary>
        Public Function SortArray(ByRef ar() As String) As String()
            Dim temps As Collections.SortedList = New Collections.SortedList
            Dim i As Integer
            If ar Is Nothing Then Return Nothing
            Try
                ' Arrays of two or fewer elements are returned as given, unsorted and not
                ' de-duplicated.
                If UBound(ar) < 2 Then Return ar
                For i = 0 To UBound(ar)
                    Try
                        ' A duplicate makes Add throw and is skipped, so each value appears once;
                        ' a Nothing element also throws and is dropped.
                        temps.Add(ar(i), ar(i))
                    Catch ex As Exception

                    End Try
                Next

                ' Because ar is ByRef, the caller's variable ends up pointing at the new sorted
                ' array as well.
                ReDim ar(temps.Count - 1)
                For i = 0 To temps.Count - 1
                    ar(i) = CStr(temps.GetByIndex(i))
                Next
            Catch ex As Exception

            End Try
            Return ar
        End Function

#Region "RSS & Weather"
        ''' <summary>
        ''' Removes every feed entry, so the watch thread has nothing to refresh until GetRSSData
        ''' adds entries again. It also re-enables the missing-key notice; RSSDataCache is left as
        ''' it is.
        ''' </summary>
        Public Sub ClearAllRSSWatches()
            If Not RSSItems Is Nothing Then
                Try
                    RSSItems.Clear()
                Catch ex As Exception

                End Try
            End If
            APIKeyWarningDisplayed = False
        End Sub

        Private Function FixURLPath(ByVal url As String) As String
            If url IsNot Nothing AndAlso url.StartsWith("file://") Then
                Dim basePath As String = Scheduler.Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath)
                If String.IsNullOrEmpty(basePath) Then basePath = "."
                Dim fullBase As String = Path.GetFullPath(basePath)
                Dim relPath As String = url.Replace("file://", "").TrimStart("/"c, "\"c)
                Dim fullPath As String = Path.GetFullPath(Path.Combine(fullBase, relPath))
                ' The trailing separator keeps a sibling folder such as C:\AppData from passing
                ' the prefix test for C:\App.
                Dim baseWithSep As String = fullBase.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                If Not fullPath.StartsWith(baseWithSep, StringComparison.OrdinalIgnoreCase) Then
                    Throw New UnauthorizedAccessException("File path is outside the application folder: " & url)
                End If
                Return fullPath
            End If
            Try
                ' The key comes from hspi_HSTouch.ini; when none is configured, the placeholders
                ' are replaced with nothing.
                Dim apikey As String = Scheduler.Global_Utils.GetSettingWithFile("", "Settings", "weatherapikey", "", "hspi_HSTouch.ini")
                If apikey = "" And (url.Contains("a_WEATHERBUG_ACODE") Or url.Contains("A_WEATHERBUG_ACODE")) And Not APIKeyWarningDisplayed Then
                    SyvoNia.Global_Utils.WriteMon(IFACE_NAME, "Weatherbug access requires an API key, please enter your key in the HSTouch plugin settings. Get a free key from weatherbug.com.", "", 0, "HubServer", 0, True, 0, 0)
                    APIKeyWarningDisplayed = True
                End If
                ' Both placeholder spellings are first turned into [WEATHERAPIKEY], so one
                ' replacement fills all three forms.
                url = url.Replace("a_WEATHERBUG_ACODE", "[WEATHERAPIKEY]")
                url = url.Replace("A_WEATHERBUG_ACODE", "[WEATHERAPIKEY]")
                url = url.Replace("[WEATHERAPIKEY]", apikey)
                Return url
            Catch ex As Exception
            End Try
            Return url
        End Function

        ''' <summary>
        ''' Thread code to monitor existing RSS feeds and fire an event to the clients when the data changes
        ''' </summary>
        Private Sub RSSWatchThreadProc()
            ' at each update interval, get RSS info for each item, compare against saved data
            ' if changed, store new value and announce change to each client
            Dim i As Integer
            ' Loop index into each feed's RSSWatchItems.
            Dim j As Integer
            Dim xmlDataSet As DataSet
            Dim feedItem As RSSItem
            Dim watchItem As RSSWatchItem
            Dim rssDataStr As String
            Dim UpdateInterval As Integer = 9

            rssDataStr = ""

            ' The interval is in minutes, from hspi_HSTouch.ini with a default of 30. A
            ' non-numeric setting gives 0, which triggers a refresh on every 10-second tick.
            UpdateInterval = Val(Trim(Scheduler.Global_Utils.GetSettingWithFile("", "Settings", "RSSUpdateInterval", "30", "hspi_HSTouch.ini")))

            SyvoNia.Global_Vars2.hsiface.WriteLog(IFACE_NAME, "RSS watch thread started. Update interval is " & UpdateInterval.ToString & " Minute(s).")

            ' Runs for the life of the process. Each tick sleeps 10 seconds, and a pass runs only
            ' when DateDiff counts at least UpdateInterval minute boundaries since LastGet;
            ' 10:29:59 to 10:30:00 already counts as one.
            While True
                If DateDiff(DateInterval.Minute, LastGet, Now) >= UpdateInterval Then
                    LastGet = Now
                    ' Clearing the cache forces fresh downloads in this pass, and the new results
                    ' also serve GetRSSData calls until the next pass.
                    RSSDataCache.Clear()
                    Dim top As Integer = RSSItems.Count - 1
                    If top >= 0 Then
                        For i = 0 To top
                            Try
                                feedItem = RSSItems.GetByIndex(i)
                            Catch ex As Exception
                                Continue For
                            End Try
                            If RSSDataCache.ContainsKey(feedItem.url) = False Then
                                Try
                                    ' With no clients connected the item is skipped entirely:
                                    ' nothing is fetched, compared or sent.
                                    If HST_Server.ClientTable.Count = 0 Then Continue For
                                    WriteDebug("RSS WATCH: Getting new data from URL: " & feedItem.url)
                                    ' File feeds go through FixURLPath, which throws for paths
                                    ' outside the application folder; that exception is dropped
                                    ' here.
                                    If feedItem.url.StartsWith("file://") Then
                                        rssDataStr = File.ReadAllText(FixURLPath(feedItem.url))
                                    Else
                                        Dim w As New WebClient
                                        w.Credentials = New NetworkCredential(feedItem.user, feedItem.pass)
                                        Try
                                            rssDataStr = w.DownloadString(FixURLPath(feedItem.url))
                                        Catch ex As Exception
                                            WriteDebug("RSS URL not responding: " & feedItem.url)
                                            ' A failed download skips this feed for the pass, so
                                            ' its watched values keep their old text.
                                            Continue For
                                        End Try
                                        w.Dispose()
                                    End If
                                    ' Responses starting with "<nodata>" are still parsed, but not
                                    ' cached.
                                    If Not rssDataStr.StartsWith("<nodata>") Then
                                        RSSDataCache.TryAdd(feedItem.url, rssDataStr)
                                    End If

                                Catch ex As Exception
                                End Try
                            Else
                                rssDataStr = RSSDataCache.Item(feedItem.url)
                            End If
                            Try
                                Dim reader As New XmlTextReader(New StringReader(rssDataStr))
                                reader.XmlResolver = Nothing
                                ' Uses the parser recorded when GetRSSData first loaded the feed,
                                ' so table and column names line up with the watched items.
                                If feedItem.use_toolkit = True Then
                                    rssdoc = RssDocument.Load(reader)
                                    xmlDataSet = rssdoc.ToDataSet()
                                    reader = Nothing
                                ElseIf feedItem.use_rssparser = True Then
                                    Dim myrssparser As New SyvoNia.clsRSSParser

                                    xmlDataSet = myrssparser.ProcessData(rssDataStr)
                                Else

                                    ' xmlDataSet is disposed and set to Nothing after each item,
                                    ' so a fresh DataSet is usually made here.
                                    If xmlDataSet Is Nothing Then xmlDataSet = New DataSet
                                    xmlDataSet.Clear()

                                    xmlDataSet.ReadXml(reader)

                                End If
                                If feedItem.RSSWatchItems.Count > 0 Then
                                    For j = 0 To feedItem.RSSWatchItems.Count - 1
                                        watchItem = feedItem.RSSWatchItems.GetByIndex(j)
                                        Dim rssDataItem As String = FindRSSItem(xmlDataSet, watchItem.Table, watchItem.Item)
                                        If rssDataItem <> watchItem.Value Then
                                            Dim theritem As String = watchItem.Item
                                            ' For the two weather hosts, this reverses the
                                            ' temperature-name swap done in GetRSSData, so clients
                                            ' get back the name they asked for. Example: a client
                                            ' asked for temp_F with Fahrenheit off, the watch
                                            ' reads temp_C, and changes are sent as temp_F.
                                            If feedItem.url.Contains("worldweatheronline.com") Or feedItem.url.Contains("forecast.vendor.example") Then
                                                If Not CBool(GetSettingWithFile("", "Settings", "gGlobalTempScaleF", "True", "settings.ini")) Then
                                                    Select Case theritem
                                                        Case "temp_C"
                                                            theritem = "temp_F"
                                                        Case "tempMaxC"
                                                            theritem = "tempMaxF"
                                                        Case "tempMinC"
                                                            theritem = "tempMinF"
                                                    End Select
                                                End If
                                            End If
                                            WriteDebug("RSS WATCH: Item changed, OLD: " & watchItem.Value & " New: " & rssDataItem)
                                            ' Format: "RSSDATACHANGE|url Chr(3) table Chr(3) item
                                            ' Chr(3) decoded value Chr(3)", followed by the Chr(2)
                                            ' terminator.
                                            Dim rssChangedCmd As String = "RSSDATACHANGE|"
                                            ' send out change command
                                            rssChangedCmd += feedItem.url & Chr(3)
                                            rssChangedCmd += watchItem.Table & Chr(3)
                                            rssChangedCmd += theritem & Chr(3)
                                            rssChangedCmd += WebUtility.HtmlDecode(rssDataItem) & Chr(3)

                                            HST_Server.SendToClients(rssChangedCmd & Chr(2))
                                            ' The raw text is stored, so the next comparison is
                                            ' against undecoded FindRSSItem output, as on the
                                            ' first load.
                                            watchItem.Value = rssDataItem
                                        End If
                                    Next
                                End If
                                reader = Nothing
                                If Not xmlDataSet Is Nothing Then
                                    xmlDataSet.Dispose()
                                    xmlDataSet = Nothing
                                End If
                                WriteDebug("RSS WATCH: Done getting new data...")
                            Catch ex As Exception
                                ' Any parse or lookup error for a feed is logged and the pass
                                ' continues with the next feed.
                                SyvoNia.Global_Vars2.hsiface.WriteLog(IFACE_NAME, "Warning, could not update RSS data for URL: " & feedItem.url & " More info: " & ex.Message)
                            End Try
                        Next
                    End If
                End If
                Threading.Thread.Sleep(10000)
            End While
        End Sub

        ''' <summary>
        ''' Maps a feed URL to its raw downloaded text; cleared at the start of each watch pass.
        ''' </summary>
        Private RSSDataCache As Concurrent.ConcurrentDictionary(Of String, String) = New Concurrent.ConcurrentDictionary(Of String, String)
        ''' <summary>
        ''' Set when the module loads, so the first watch pass runs only after UpdateInterval
        ''' minutes.
        ''' </summary>
        Private LastGet As DateTime = DateTime.Now

        ''' <summary>
        ''' Returns the HTML-decoded text of column item in table of the feed at url, or "" on any
        ''' failure. A table/item already known is answered from its watched value without fetching.
        ''' Otherwise the text comes from the cache or a download, is parsed, and the feed and item
        ''' are registered so the watch thread keeps them current.
        ''' </summary>
        Public Function GetRSSData(ByVal url As String, ByVal table As String, ByVal item As String, ByVal user As String, ByVal pass As String) As String

            Try
                ' create the RSS watch thread if it doesn't exist
                If RSSWatchThread Is Nothing Then
                    RSSWatchThread = New Threading.Thread(AddressOf RSSWatchThreadProc)
                    RSSWatchThread.Start()
                End If

                Dim rssDoStr As String = ""
                Dim xmlDataSet As DataSet = Nothing
                Dim feedItem As RSSItem = Nothing
                Dim useTK As Boolean = False
                Dim useRSSparser As Boolean = False
                Dim rssDataStr As String = ""

                ' For the two weather hosts, Fahrenheit item names are read from the Celsius
                ' columns when the global Fahrenheit setting is off.
                If url.Contains("worldweatheronline.com") Or url.Contains("forecast.vendor.example") Then
                    If Not CBool(GetSettingWithFile("", "Settings", "gGlobalTempScaleF", "True", "settings.ini")) Then
                        Select Case item
                            Case "temp_F"
                                item = "temp_C"
                            Case "tempMaxF"
                                item = "tempMaxC"
                            Case "tempMinF"
                                item = "tempMinC"
                        End Select
                    End If
                End If

                rssDoStr = ""
                xmlDataSet = Nothing
                feedItem = Nothing
                useTK = False
                useRSSparser = False
                rssDataStr = ""

                If RSSItems.Contains(url) Then
                    Try
                        feedItem = RSSItems.Item(url)
                        WriteDebug("Found saved RSS DB entry for URL: " & url)
                    Catch ex As Exception
                    End Try
                Else

                    ' A stored entry may sit under the alternate feed path that an earlier call
                    ' switched to.
                    If RSSItems.Contains(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")) Then

                        Try
                            feedItem = RSSItems.Item(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1"))
                            WriteDebug("Found saved RSS DB entry for URL: " & url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1"))
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' found the rss url/item and already have it's data
                If Not feedItem Is Nothing Then
                    ' Once an item is registered, the result is whatever the watch thread last saw
                    ' for it, decoded.
                    If feedItem.RSSWatchItems.Contains(table & " " & item) Then
                        Return WebUtility.HtmlDecode(CType(feedItem.RSSWatchItems.Item(table & " " & item), RSSWatchItem).Value)
                    End If
                End If

                ' A cached download from the current watch pass is reused without another request.
                If RSSDataCache.ContainsKey(url) Then
                    rssDataStr = RSSDataCache.Item(url)
                Else

                    Try
                        If url.StartsWith("file://") Then
                            rssDataStr = File.ReadAllText(FixURLPath(url))
                            WriteDebug("Adding new RSS DB entry for FILE: " & url)
                        Else
                            Dim wc As New WebClient
                            wc.Credentials = New NetworkCredential(user, pass)

                            Try
                                rssDataStr = wc.DownloadString(FixURLPath(url))
                                ' If the primary weather feed path returns an <error> body, the
                                ' alternate path is fetched. url is switched only when that
                                ' succeeds, so the cache and RSSItems key use the working path.
                                If url.ToLower.Contains("free.worldweatheronline.com") AndAlso rssDataStr.Contains("<error>") Then
                                    ' try alternate URL
                                    rssDataStr = wc.DownloadString(FixURLPath(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")))
                                    If Not rssDataStr.Contains("<error>") Then
                                        url = url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")
                                    End If

                                End If
                                WriteDebug("Adding new RSS DB entry for URL: " & url)
                            Catch ex As Exception
                                WriteDebug("RSS URL not responding: " & url)
                                ' A download failure returns "" and registers nothing, so the next
                                ' call tries again.
                                Return ""
                            End Try
                        End If
                        ' Text starting with "<nodata>" is not cached, so later calls download it
                        ' again.
                        If Not rssDataStr.StartsWith("<nodata>") Then
                            RSSDataCache.TryAdd(url, rssDataStr)
                        End If
                    Catch ex As Exception

                    End Try
                End If

                Try
                    ' Parsers are tried in order: DataSet.ReadXml, then RssToolkit on the same
                    ' reader, then clsRSSParser on the raw text. The one that succeeds is recorded
                    ' for the watch thread. Setting XmlResolver to Nothing stops external
                    ' resources from being resolved while reading.
                    Dim reader As New XmlTextReader(New StringReader(rssDataStr))
                    reader.XmlResolver = Nothing
                    xmlDataSet = New DataSet
                    Try
                        xmlDataSet.ReadXml(reader)
                        ' Reported as Unhandled in VS2010, but clearly handled here for RSS data errors
                    Catch ex As Exception
                        Try
                            Try
                                xmlDataSet.Dispose()
                                xmlDataSet = Nothing
                            Catch xex As Exception

                            End Try
                            rssdoc = RssDocument.Load(reader)
                            xmlDataSet = rssdoc.ToDataSet()
                            useTK = True
                        Catch ex1 As Exception
                            Dim myrssparser As New SyvoNia.clsRSSParser

                            Try
                                Try
                                    xmlDataSet.Dispose()
                                    xmlDataSet = Nothing
                                Catch xex As Exception

                                End Try
                                xmlDataSet = myrssparser.ProcessData(rssDataStr)
                                If xmlDataSet Is Nothing Then
                                    Return ""
                                End If

                                useRSSparser = True
                            Catch ex2 As Exception
                                WriteDebug("Error getting RSS data(4): " & ex2.Message & " URL: " & url)
                                Return ""
                            End Try
                        End Try
                    End Try
                Catch ex As Exception
                    WriteDebug("Error getting RSS data(3): " & ex.Message & " URL: " & url)
                    Return ""
                End Try
                Dim rssDataItem As String = ""
                If Not xmlDataSet Is Nothing Then
                    rssDataItem = FindRSSItem(xmlDataSet, table, item)
                    ' A new feed is registered with its credentials and the parser that worked, so
                    ' the watch thread can refetch and parse it the same way.
                    If feedItem Is Nothing Then
                        feedItem = New RSSItem
                        feedItem.use_toolkit = useTK
                        feedItem.use_rssparser = useRSSparser
                        feedItem.url = url
                        feedItem.user = user
                        feedItem.pass = pass
                        RSSItems.Add(url, feedItem)
                    End If
                    Dim rssWItem As New RSSWatchItem
                    rssWItem.Table = table
                    rssWItem.Item = item
                    rssWItem.Value = rssDataItem
                    ' The key joins table and item with one space, the same form the lookup above
                    ' uses.
                    feedItem.RSSWatchItems.Add(table & " " & item, rssWItem)
                End If

                WriteDebug("Done adding new RSS DB entry")
                Console.WriteLine("RSS ITEM: " & rssDataItem)
                ' The value is stored raw but returned HTML-decoded, the same form the change
                ' messages carry.
                rssDataItem = WebUtility.HtmlDecode(rssDataItem)
                Console.WriteLine("RSS ITEM after decode: " & rssDataItem)

                Return rssDataItem
            Catch ex As Exception
                WriteDebug("Error getting RSS data(1): " & ex.Message)

            End Try
            Return ""

        End Function

        ''' <summary>
        ''' Finds the first DataSet table whose name matches table, ignoring case, and collects the
        ''' values of the column whose Caption matches item across all its rows. Returns "" when
        ''' nothing matches or on error.
        ''' </summary>
        Private Function FindRSSItem(ByVal ds As DataSet, ByVal table As String, ByVal item As String) As String
            Dim htItem As String = ""
            Dim retItem As String = ""
            Dim found As Boolean

            Try
                Dim tableCnt As Integer
                For tableCnt = 0 To ds.Tables.Count - 1


                    If ds.Tables.Item(tableCnt).TableName.ToLower = table.ToLower Then
                        Dim htRows As DataRowCollection = ds.Tables.Item(tableCnt).Rows
                        Dim htColumns As DataColumnCollection = ds.Tables.Item(tableCnt).Columns

                        Dim htRowCtr As Integer
                        For htRowCtr = 0 To htRows.Count - 1

                            Dim htRow As DataRow = htRows.Item(htRowCtr)

                            Dim HtColCtr As Integer
                            For HtColCtr = 0 To htRow.ItemArray.Length - 1
                                ' Columns are matched by Caption, not ColumnName, with case
                                ' ignored.
                                If htColumns.Item(HtColCtr).Caption.ToLower = item.ToLower Then
                                    found = True
                                    If retItem = "" Then
                                        retItem = htRow(HtColCtr).ToString()
                                    Else
                                        ' Several rows are joined by Chr(4). Example: three rows
                                        ' with titles A, B and C give "A" Chr(4) "B" Chr(4) "C".
                                        retItem &= Chr(4) & htRow(HtColCtr).ToString()
                                    End If
                                End If
                            Next
                        Next
                        ' Stops at the first matching table that had the column. A matching table
                        ' without it lets the search continue to later tables with the same name.
                        If found = True Then Return retItem
                    End If
                Next
                Return ""

            Catch ex As Exception
                ' Errors, including ds being Nothing, are logged and give "".
                SyvoNia.Global_Vars2.hsiface.WriteLog(IFACE_NAME, "Error getting RSS data(2): " & ex.Message)
            End Try
            Return ""

        End Function

#End Region

#End Region

    End Module


End Namespace
