// Stands in for the records and helper classes of the maker's legacy application API (HomeSeerAPI.dll): log entries, pairs, links, events, speaker hosts, media records.
using System;

namespace HomeSeerAPI
{
    /// <summary>One log line as handed to plug-ins and scripts.</summary>
    [Serializable]
    public class LogEntry
    {
        public DateTime LogTime;
        public string LogType = "";
        public string LogText = "";
        public string LogStyleColor = "";
        public int LogPriority;
        public string LogFrom = "";
        public int LogErrorCode;
        public int LogLength;
        public int LogID;
    }

    /// <summary>A name/value pair: a structure, as EvTrig_DEVICE_VALUE's device list fills one declared = Nothing.</summary>
    [Serializable]
    public struct Pair
    {
        public string Name;
        public string Value;
    }

    /// <summary>A web page link a plug-in registers (menu link, config link, help link).</summary>
    [Serializable]
    public partial class WebPageDesc
    {
        public string link = "";
        public string linktext = "";
        public string page_title = "";
        public string plugInName = "";
        public string plugInInstance = "";
        public string PluginID = "";
        public string Parms = "";
        public int order;
        public bool IsJUI;
        public int JUIPageType;

        /// <summary>Kind of page a link registers, held in JUIPageType: 0 and 1 are the Jui settings and device-config pages, 2 a plug-in feature page (RegisterFeaturePage).</summary>
        public enum JuiType
        {
            UserInterfaceTab = 2,
            MenuPage = 3,
            DeviceUtilityPage = 4
        }
    }

    /// <summary>The last voice command a speaker client heard.</summary>
    [Serializable]
    public class clsLastVR
    {
        public string Raw = "";
        public string Parsed = "";
        public string Host = "";
        public string Instance = "";
        public int ID;
        public DateTime Time;
    }

    /// <summary>A connected speaker client (host and instance) and its state.</summary>
    public class RemoteHost
    {
        public string hostname = "";
        public string instance = "";
        public string ipaddr = "";
        public long clientID;
        public IFromSpeaker client;
        public bool valid;
        /// <summary>The voice recognition object the program keeps for this host.</summary>
        public object vr;
        public int SpeakingCount;
        public DateTime LastBusyCheck;
        public readonly object Lock = new object();
    }

    /// <summary>A search hit a plug-in returns.</summary>
    [Serializable]
    public class SearchReturn
    {
        public string RType = "";
        public string RDescription = "";
        public string RValue = "";
    }

    [Serializable]
    public struct strEventTriggerGroupData
    {
        public int GroupNumber;
        public string[] Triggers;
    }

    /// <summary>An event's data as handed to plug-ins and scripts.</summary>
    [Serializable]
    public struct strEventData
    {
        public int Event_Ref;
        public string Event_Name;
        public string Event_Type;
        public int GroupID;
        public string GroupName;
        public string UserNote;
        public string[] Actions;
        public int Action_Count;
        public TimeSpan Retrigger_Delay;
        public int Trigger_Count;
        public strEventTriggerGroupData[] Trigger_Groups;
        public bool Flag_Enabled;
        public bool Flag_Security;
        public bool Flag_Delayed_Event;
        public bool Flag_Priority_Event;
        public bool Flag_Include_in_Powerfail;
        public bool Flag_Do_Not_Log;
        public bool Flag_Delete_After_Trigger;
        public DateTime Last_Triggered;
    }

    /// <summary>An event group's data as handed to plug-ins and scripts.</summary>
    [Serializable]
    public struct strEventGroupData
    {
        public string GroupName;
        public int GroupID;
        public string[] Global_Actions;
        public string[] Global_Conditions;
        public int Global_Actions_Count;
        public int Global_Conditions_Count;
    }

    /// <summary>Lets a script call a running plug-in's functions through the application object.</summary>
    public class PluginAccess
    {
        private readonly IHSApplication mHs;
        private readonly string mName;
        private readonly string mInstance;

        public PluginAccess(IHSApplication hs, string pluginName, string pluginInstance)
        {
            mHs = hs ?? throw new ArgumentNullException(nameof(hs));
            mName = pluginName ?? "";
            mInstance = pluginInstance ?? "";
        }

        /// <summary>True when the plug-in (and instance, if given) is in the program's list of running plug-ins.</summary>
        public bool Connected
        {
            get
            {
                string[] list = mHs.GetPluginsList();
                if (list == null) return false;
                foreach (string entry in list)
                {
                    if (entry == null) continue;
                    string e = entry.Trim();
                    int colon = e.IndexOf(':');
                    string name = colon >= 0 ? e.Substring(0, colon) : e;
                    string inst = colon >= 0 ? e.Substring(colon + 1) : "";
                    if (string.Equals(name.Trim(), mName, StringComparison.OrdinalIgnoreCase)
                        && (mInstance.Length == 0 || string.Equals(inst.Trim(), mInstance, StringComparison.OrdinalIgnoreCase)))
                        return true;
                }
                return false;
            }
        }

        public object PluginFunction(string func, object[] parms)
        {
            return mHs.PluginFunction(mName, mInstance, func, parms);
        }
    }

    // Media library records exchanged with media plug-ins.
    [Serializable]
    public struct Lib_Entry_Key
    {
        public int iKey;
        public string sKey;
        public string Title;
        public string Library;
    }

    [Serializable]
    public struct Lib_Entry
    {
        public Lib_Entry_Key Key;
        public string Title;
        public string Album;
        public string Artist;
        public string Genre;
        public string Cover_path;
        public int LengthSeconds;
        public eLib_Media_Type Lib_Media_Type;
        public ushort Lib_Type;
    }

    [Serializable]
    public struct Lib_Type
    {
        public string Name;
        public ushort Number;
    }

    [Serializable]
    public struct Playlist_Entry
    {
        public int Playlist_Key;
        public string Playlist_Name;
        public ushort Lib_Type;
    }

    [Serializable]
    public struct Play_Match_Info
    {
        public string L1_Genre;
        public string L2_Artist;
        public string L3_Album;
        public string L4_Title;
        public string Playlist;
        public eLib_Media_Type Lib_Media_Type;
    }

    [Serializable]
    public struct Query_Data
    {
        public string[] Data;
        public eQRDataType DataType;
    }

    [Serializable]
    public struct Query_Object
    {
        public Query_Data[] QueryData;
        public eQRDataType[] ResponseData;
    }

    [Serializable]
    public struct Response_Data
    {
        public string Title;
        public string Key;
    }

    [Serializable]
    public struct Response_Object
    {
        public Response_Data[] Data;
    }
}
