// Stands in for the SDK's HomeSeer.PluginSdk.IPlugin (what the server calls on a connected plug-in, as its holders and pages call it) and PluginStatus.
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Events;

namespace HomeSeer.PluginSdk
{
    /// <summary>A plug-in as the server sees it over the plug-in connection.</summary>
    public partial interface IPlugin
    {
        string Id { get; }
        string Name { get; }
        int AccessLevel { get; }
        bool SupportsConfigDevice { get; }
        bool SupportsConfigDeviceAll { get; }
        bool SupportsConfigFeature { get; }
        /// <summary>True when the plug-in has settings pages (clshspi adds its "Settings" link).</summary>
        bool HasSettings { get; }

        bool InitIO();
        void ShutdownIO();
        PluginStatus OnStatusCheck();
        EPollResponse UpdateStatusNow(int devOrFeatRef);
        void SetIOMulti(List<ControlEvent> colSend);
        void HsEvent(HSEvent eventType, object[] @params);
        void SpeakIn(int speechDevice, string spokenText, bool wait, string host);
        object PluginFunction(string procName, object[] @params);
        object PluginPropertyGet(string propName);
        void PluginPropertySet(string propName, object value);
        string PostBackProc(string page, string data, string user, int userRights);

        string GetJuiSettingsPages();
        bool SaveJuiSettingsPages(string jsonString);
        bool HasJuiDeviceConfigPage(int devOrFeatRef);
        string GetJuiDeviceConfigPage(int devOrFeatRef);
        bool SaveJuiDeviceConfigPage(string pageContent, int deviceRef);

        int ActionCount { get; }
        string GetActionNameByNumber(int actionNumber);
        string ActionBuildUI(TrigActInfo actInfo);
        bool ActionConfigured(TrigActInfo actInfo);
        string ActionFormatUI(TrigActInfo actInfo);
        EventUpdateReturnData ActionProcessPostUI(Dictionary<string, string> postData, TrigActInfo actInfo);
        bool ActionReferencesDevice(TrigActInfo actInfo, int devOrFeatRef);
        int[] ActionReferencedDevicesOrFeatures(TrigActInfo actInfo);
        bool HandleAction(TrigActInfo actInfo);

        int TriggerCount { get; }
        string GetTriggerNameByNumber(int triggerNumber);
        bool TriggerCanBeCondition(int triggerNumber);
        int GetSubTriggerCount(int triggerNumber);
        string GetSubTriggerNameByNumber(int triggerNumber, int subTriggerNumber);
        bool IsTriggerConfigValid(TrigActInfo trigInfo);
        string TriggerBuildUI(TrigActInfo trigInfo);
        EventUpdateReturnData TriggerProcessPostUI(Dictionary<string, string> postData, TrigActInfo trigInfo);
        string TriggerFormatUI(TrigActInfo trigInfo);
        bool TriggerReferencesDeviceOrFeature(TrigActInfo trigInfo, int devOrFeatRef);
        int[] TriggerReferencedDevicesOrFeatures(TrigActInfo trigInfo);
        bool TriggerTrue(TrigActInfo trigInfo, bool isCondition);
    }

    /// <summary>How a plug-in reports its health.</summary>
    [Serializable]
    public class PluginStatus
    {
        /// <summary>The numbers are those of the legacy API's interface status, which callers cast to and from.</summary>
        public enum StatusType
        {
            Ok = 0
        }

        public PluginStatus(StatusType status, string statusText)
        {
            Status = status;
            StatusText = statusText ?? "";
        }

        public StatusType Status { get; }
        public string StatusText { get; }
    }
}
