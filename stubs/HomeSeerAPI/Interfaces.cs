// Stands in for the plug-in interfaces of the maker's legacy application API (HomeSeerAPI.dll): IPlugInAPI, IAllRemoteAPI and the other remote interfaces.
using System;
using System.Collections.Generic;

namespace HomeSeerAPI
{
    // C# lets one interface hold named parameterized properties of only one name, so each of IPlugInAPI's
    // parameterized properties sits in its own base interface; callers see them as members of IPlugInAPI.
    public interface IPlugInAPI_ActionName { [System.Runtime.CompilerServices.IndexerName("ActionName")] string this[int ActionNumber] { get; } }
    public interface IPlugInAPI_Condition { [System.Runtime.CompilerServices.IndexerName("Condition")] bool this[IPlugInAPI.strTrigActInfo TrigInfo] { get; set; } }
    public interface IPlugInAPI_HasConditions { [System.Runtime.CompilerServices.IndexerName("HasConditions")] bool this[int TriggerNumber] { get; } }
    public interface IPlugInAPI_SubTriggerCount { [System.Runtime.CompilerServices.IndexerName("SubTriggerCount")] int this[int TriggerNumber] { get; } }
    public interface IPlugInAPI_SubTriggerName { [System.Runtime.CompilerServices.IndexerName("SubTriggerName")] string this[int TriggerNumber, int SubTriggerNumber] { get; } }
    public interface IPlugInAPI_TriggerConfigured { [System.Runtime.CompilerServices.IndexerName("TriggerConfigured")] bool this[IPlugInAPI.strTrigActInfo TrigInfo] { get; } }
    public interface IPlugInAPI_TriggerName { [System.Runtime.CompilerServices.IndexerName("TriggerName")] string this[int TriggerNumber] { get; } }

    /// <summary>What the program calls on a legacy plug-in.</summary>
    public interface IPlugInAPI : IPlugInAPI_ActionName, IPlugInAPI_Condition, IPlugInAPI_HasConditions, IPlugInAPI_SubTriggerCount, IPlugInAPI_SubTriggerName, IPlugInAPI_TriggerConfigured, IPlugInAPI_TriggerName
    {
        int AccessLevel();
        bool ActionAdvancedMode { get; set; }
        string ActionBuildUI(string sUnique, strTrigActInfo ActInfo);
        bool ActionConfigured(strTrigActInfo ActInfo);
        int ActionCount();
        string ActionFormatUI(strTrigActInfo ActInfo);
        strMultiReturn ActionProcessPostUI(System.Collections.Specialized.NameValueCollection PostData, strTrigActInfo ActInfo);
        int Capabilities();
        string ConfigDevice(int @ref, string user, int userRights, bool newDevice);
        Enums.ConfigDevicePostReturn ConfigDevicePost(int @ref, string data, string user, int userRights);
        string GenPage(string link);
        string GetPagePlugin(string page, string user, int userRights, string queryString);
        bool HandleAction(strTrigActInfo ActInfo);
        bool HasTriggers { get; }
        void HSEvent(Enums.HSEvent EventType, object[] parms);
        string InitIO(string port);
        strInterfaceStatus InterfaceStatus();
        string Name { get; }
        string PagePut(string data);
        PollResultInfo PollDevice(int dvref);
        string PostBackProc(string page, string data, string user, int userRights);
        bool RaisesGenericCallbacks();
        void SetIOMulti(List<CAPI.CAPIControl> colSend);
        void ShutdownIO();
        bool SupportsAddDevice();
        bool SupportsConfigDevice();
        bool SupportsConfigDeviceAll();
        bool SupportsMultipleInstances();
        string TriggerBuildUI(string sUnique, strTrigActInfo TrigInfo);
        int TriggerCount { get; }
        string TriggerFormatUI(strTrigActInfo TrigInfo);
        strMultiReturn TriggerProcessPostUI(System.Collections.Specialized.NameValueCollection PostData, strTrigActInfo TrigInfoIN);
        bool TriggerTrue(strTrigActInfo TrigInfo);
        bool ActionReferencesDevice(strTrigActInfo ActInfo, int dvRef);
        bool TriggerReferencesDevice(strTrigActInfo TrigInfo, int dvRef);
        bool SupportsMultipleInstancesSingleEXE();
        void SpeakIn(int device, string txt, bool w, string host);
        object PluginFunction(string proc, object[] parms);
        object PluginPropertyGet(string proc, object[] parms);
        void PluginPropertySet(string proc, object value);

        [Serializable]
        public struct strTrigActInfo
        {
            public int evRef;
            public string Instance;
            public byte[] DataIn;
            public int UID;
            public int TANumber;
            public int SubTANumber;
        }

        [Serializable]
        public struct strMultiReturn
        {
            public string sResult;
            public byte[] DataOut;
            public strTrigActInfo TrigActInfo;
        }

        // Numeric values must equal HomeSeer.PluginSdk's PluginStatus.StatusType: ObbeRio casts between them.
        [Serializable]
        public enum enumInterfaceStatus { OK = 0, INFO = 1, WARNING = 2, CRITICAL = 3, FATAL = 4 }

        [Serializable]
        public struct strInterfaceStatus
        {
            public enumInterfaceStatus intStatus;
            public string sStatus;
        }

        [Serializable]
        public enum enumPollResult
        {
            Polling_Unknown_Error = 0, Polling_Success = 1, Polling_Success_Timed_Out = 2, Polling_Task_Not_Initiated = 3,
            Polling_Error_Communicating_With_Plugin = 4, Polling_Error_Device_Not_Found = 5, Polling_Failure_Other_Reason = 6
        }

        [Serializable]
        public struct PollResultInfo
        {
            public enumPollResult Result;
            public double Value;
        }
    }

    /// <summary>The interface a plug-in connection is reached through: the plug-in calls and, for media plug-ins, the media calls.</summary>
    public interface IAllRemoteAPI : IPlugInAPI, IMediaAPI_HS
    {
    }

    /// <summary>Media player calls (music library, play lists, transport).</summary>
    public interface IMediaAPI_HS
    {
        void SetPlugin(string plugin_name, string plugin_instance);
        Lib_Entry_Key CurrentlyPlaying();
        Lib_Entry_Key[] CurrentPlayList();
        bool CurrentPlayListAdd(Lib_Entry_Key[] TrackKeys);
        void CurrentPlayListClear();
        int CurrentPlayListCount();
        Lib_Entry_Key[] CurrentPlayListRange(int Start, int Count);
        bool CurrentPlayListSet(Lib_Entry_Key[] TrackKeys);
        string[] LibGetAlbums(string artist, string genre, ushort Lib_Type);
        string[] LibGetArtists(string album, string genre, ushort Lib_Type);
        Lib_Entry LibGetEntry(Lib_Entry_Key Key);
        string[] LibGetGenres(ushort Lib_Type);
        Lib_Entry[] LibGetLibrary();
        Lib_Entry[] LibGetLibrarybyLibType(ushort Lib_Type);
        int LibGetLibraryCount();
        int LibGetLibraryCountbyEntryType(eLib_Media_Type EntryType);
        int LibGetLibraryCountbyLibType(ushort Lib_Type);
        int LibGetLibraryCountbyType(ushort Lib_Type, eLib_Media_Type EntryType);
        Lib_Entry[] LibGetLibraryRange(int Start, int Count);
        Lib_Entry[] LibGetLibraryRangebyEntryType(int Start, int Count, eLib_Media_Type EntryType);
        Lib_Entry[] LibGetLibraryRangebyLibType(int Start, int Count, ushort LibType);
        Lib_Entry[] LibGetLibraryRangebyType(int Start, int Count, ushort LibType, eLib_Media_Type EntryType);
        Lib_Type[] LibGetLibraryTypes();
        Playlist_Entry[] LibGetPlaylists(ushort Lib_Type = 0);
        Lib_Entry[] LibGetPlaylistTracks(Playlist_Entry Playlist);
        Lib_Entry_Key[] LibGetTracks(string artist, string album, string genre, ushort Lib_Type);
        bool LibLoading { get; }
        void Play(Lib_Entry_Key Key);
        void PlayGenre(string GenreName, ushort Lib_Type, eLib_Media_Type EntryType);
        void PlayGenreAt(string GenreName, ushort Lib_Type, eLib_Media_Type EntryType, Lib_Entry_Key Start_Track);
        bool Playlist_Add(Playlist_Entry Playlist);
        bool Playlist_Add_Track(Playlist_Entry Playlist, Lib_Entry_Key TrackKey);
        bool Playlist_Add_Tracks(Playlist_Entry Playlist, Lib_Entry_Key[] TrackKeys);
        bool Playlist_Delete(Playlist_Entry Playlist);
        bool Playlist_Delete_Track(Playlist_Entry Playlist, Lib_Entry_Key TrackKey);
        bool Playlist_Delete_Tracks(Playlist_Entry Playlist, Lib_Entry_Key[] TrackKeys);
        void PlayPlaylist(Playlist_Entry Playlist);
        void PlayPlaylistAt(Playlist_Entry Playlist, Lib_Entry_Key Start_Key);
        void PlayMatch(Play_Match_Info MatchInfo);
        Response_Object GetMatch(Query_Object QData);
        bool Playlist_Add_Matched_Tracks(Playlist_Entry Playlist, Play_Match_Info MatchInfo);
        void Pause();
        void AdjustVolume(int Amount, eVolumeDirection Direction = eVolumeDirection.Both);
        void Halt();
        void Mute(mute_modes Mode);
        mute_modes Muted { get; }
        int PlayerPosition { get; }
        void Repeat(repeat_modes Mode);
        repeat_modes Repeating { get; }
        void SelectTrack(int TrackKey, int PlaylistKey = -1);
        void Shuffle(shuffle_modes Mode);
        shuffle_modes Shuffled { get; }
        void SkipTracks(int SkipValue);
        void SkipToTrack(string TrackName);
        player_state_values State { get; }
        int Volume { get; }
    }

    /// <summary>Calls the program makes on a connected speaker client.</summary>
    public interface IFromSpeaker
    {
        bool Disconnect();
        int GetListenMode();
        bool GetListenStatus();
        bool GetMuteStatus();
        short GetPauseStatus();
        string GetVoiceName();
        int GetVolume();
        bool IsBusy();
        string MEDIAFunction(media_operation_values operation, string p);
        int MEDIAPlay(string filename, int fsize);
        void MuteAudio();
        void PauseAudio();
        void PlayWaveFile(string fname, int fsize);
        int SendMessage(string message, bool showballoon);
        int SetListenMode(int mode);
        void SetSpeaker(string speaker_name);
        int SetSpeakingSpeed(int speed);
        short SetVoice(string voice);
        void SetVolume(int vol);
        void SetVRState(string state);
        void SpeakText(string speaktxt, bool wait);
        void SpeakToFile(string txt, string fname, string voice = "");
        void StartListen();
        void StopListen();
        void StopSpeaking();
        void UnMuteAudio();
        void UnPauseAudio();
        void VRChanged();
    }

    /// <summary>Calls a speaker client makes on the program (remote speech service).</summary>
    public interface ISpeechAPI
    {
        int GetTestNumber();
        int version();
        int RemoteHostsListCount();
        void RemoveHostByClientID(long id);
        void RemoveHost(string host, string instance);
        string ConnectLocal(string hostname, string instance, string ipaddr, string user, string pw, IFromSpeaker hostapi);
        void DisconnectLocal(long client_id);
        string Connect(string hostname, string instance, string ipaddr, string user, string pw);
        bool IsHostConnected(string host, string instance);
        void VRChanged(RemoteHost rh);
        Microsoft.VisualBasic.Collection GetHostsList(string host_instance);
        void SetSpeaker(string speaker_name, string host_instance);
        int SetSpeakingSpeed(int speed, string host_instance);
        void PauseAudio(string host_instance);
        void UnPauseAudio(string host_instance);
        void MuteAudio(string host_instance);
        void UnMuteAudio(string host_instance);
        void SetVRState(string state, string host_instance);
        speak_error_values Speak(string txt, bool wait, string host_Specified, speak_type_values mtype, bool showballoon, int fsize);
        void WaveDone(string host, string instance);
        void SpeakDone(string host, string instance);
        bool IsSpeaking(string host);
        void StopSpeaking(string host_instance);
        string GetAttentionMenu(string host, string instance);
        string CreateGrammar(string host, string instance, string AttentionWord, string YesWord, string NoWord, string IgnoreWord);
        void Reset_mDoIt(string host, string instance);
        string GetCommandMenu(string host, string instance);
        void SetAttentionPhrases(string attstr, string attackstr, string ignorestr, string ignoreackstr, string host, string instance);
        void SetLastVR(string raw_phrase, string parsed_phrase, int id, string host, string instance);
        string Recognize(string raw_phrase, string parsed_phrase, int id, string host, string instance);
        void MEDIAPlay(string filename, string host_instance);
        string MEDIAFunction(media_operation_values operation, string p, string host_instance);
        int GetVolume(string host_instance);
        bool GetMuteStatus(string host_instance);
        bool GetListenStatus(string host_instance);
        int GetPauseStatus(string host_instance);
        string GetVoiceName(string host_instance);
        void SetVolume(int vol, string host_instance);
        void StartListening(string host_instance);
        void StopListening(string host_instance);
        int SetVoice(string voice, string host_instance);
        int SetListenMode(int mode, string host_instance);
        int GetListenMode(string host_instance);
        string RecognizeRaw(string phrase, string host, string instance);
    }

    /// <summary>Callbacks a legacy plug-in makes on the program.</summary>
    public interface IAppCallbackAPI
    {
        double APIVersion { get; }
        int CheckRegistrationStatus(string piname);
        void RegisterProxySpeakPlug(string PIName, string PIInstance);
        void UnRegisterProxySpeakPlug(string PIName, string PIInstance);
        void RegisterEventCB(Enums.HSEvent evtype, string PIName, string PIInstance);
        void RegisterLink(WebPageDesc cbo);
        void UnRegisterAllLinks(string PIName);
        void RegisterConfigLink(WebPageDesc cbo);
        void RegisterGenericEventCB(string GenericType, string PIName, string PIInstance);
        void UnRegisterGenericEventCB(string GenericType, string PIName, string PIInstance);
        void RaiseGenericEventCB(string GenericType, object[] Parms, string PIName, string PIInstance);
        IPlugInAPI.strTrigActInfo[] TriggerMatches(string Plug_Name, int TrigID, int SubTrig);
        IPlugInAPI.strTrigActInfo[] TriggerMatchesInst(string Plug_Name, string Plug_Inst, int TrigID, int SubTrig);
        void TriggerFire(string Plug_Name, IPlugInAPI.strTrigActInfo TrigInfo);
        IPlugInAPI.strTrigActInfo[] GetTriggers(string PIName);
        IPlugInAPI.strTrigActInfo[] GetTriggersInst(string Plug_Name, string Plug_Inst);
        IPlugInAPI.strTrigActInfo[] GetActions(string PIName);
        IPlugInAPI.strTrigActInfo[] GetActionsInst(string Plug_Name, string Plug_Inst);
        void ConfigPageCommandsAdd(string key, string value);
        void ConfigDivToUpdateAdd(string key, string value);
        void ConfigPropertySetAdd(string key, string value);
    }

}
