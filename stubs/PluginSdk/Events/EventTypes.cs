// Stands in for the SDK's HomeSeer.PluginSdk.Events: TrigActInfo, EventData, EventTriggerGroupData, EventGroupData (the fields the callers fill and copy).
using System;

namespace HomeSeer.PluginSdk.Events
{
    /// <summary>Identifies a plug-in trigger or action inside an event, with the plug-in's own data for it.</summary>
    [Serializable]
    public class TrigActInfo
    {
        public int evRef { get; set; }
        public int UID { get; set; }
        public int TANumber { get; set; }
        public int SubTANumber { get; set; }
        public string Instance { get; set; } = "";
        public byte[] DataIn { get; set; }
        public bool IsCondition { get; set; }
    }

    [Serializable]
    public class EventTriggerGroupData
    {
        public int GroupNumber { get; set; }
        public string[] Triggers { get; set; }
    }

    /// <summary>A summary of one event.</summary>
    [Serializable]
    public class EventData
    {
        public int Event_Ref { get; set; }
        public string Event_Name { get; set; }
        public string Event_Type { get; set; }
        public int GroupID { get; set; }
        public string GroupName { get; set; }
        public string UserNote { get; set; }
        public string[] Actions { get; set; }
        public int Action_Count { get; set; }
        public TimeSpan Retrigger_Delay { get; set; }
        public int Trigger_Count { get; set; }
        public int Trigger_Group_Count { get; set; }
        public EventTriggerGroupData[] Trigger_Groups { get; set; }
        public DateTime Last_Triggered { get; set; }
        public bool Flag_Enabled { get; set; }
        public bool Flag_Security { get; set; }
        public bool Flag_Delayed_Event { get; set; }
        public bool Flag_Priority_Event { get; set; }
        public bool Flag_Include_in_Powerfail { get; set; }
        public bool Flag_Do_Not_Log { get; set; }
        public bool Flag_Delete_After_Trigger { get; set; }
        public bool FlagVoiceCommand { get; set; }
        public bool FlagGoogleDiscoveryEnabled { get; set; }
        public bool FlagAlexaDiscoveryEnabled { get; set; }

        /// <summary>Empties every field.</summary>
        public void Clear()
        {
            Event_Ref = 0; Event_Name = ""; Event_Type = ""; GroupID = 0; GroupName = ""; UserNote = "";
            Actions = new string[0]; Action_Count = 0; Retrigger_Delay = TimeSpan.Zero;
            Trigger_Count = 0; Trigger_Group_Count = 0; Trigger_Groups = new EventTriggerGroupData[0];
            Last_Triggered = DateTime.MinValue;
            Flag_Enabled = Flag_Security = Flag_Delayed_Event = Flag_Priority_Event = false;
            Flag_Include_in_Powerfail = Flag_Do_Not_Log = Flag_Delete_After_Trigger = false;
            FlagVoiceCommand = FlagGoogleDiscoveryEnabled = FlagAlexaDiscoveryEnabled = false;
        }
    }

    /// <summary>A summary of one event group with its global actions and conditions.</summary>
    [Serializable]
    public class EventGroupData
    {
        public int GroupID { get; set; }
        public string GroupName { get; set; }
        public string[] Global_Actions { get; set; }
        public string[] Global_Conditions { get; set; }
        public int Global_Actions_Count { get; set; }
        public int Global_Conditions_Count { get; set; }

        public void Clear()
        {
            GroupID = 0; GroupName = "";
            Global_Actions = new string[0]; Global_Conditions = new string[0];
            Global_Actions_Count = 0; Global_Conditions_Count = 0;
        }
    }
}
