/*
 * Extension methods that convert between the legacy HomeSeerAPI structures and the Plugin SDK
 * types, mostly as ToLegacyType and ToModernType pairs. Most conversions copy fields of the same
 * name and cast enums by their numeric value, so each pair of enum declarations has to agree value
 * by value. Conversions of composite types call the conversions of their parts, such as trigger
 * groups inside event data and trigger info inside multi-return data. Only the legacy-to-modern
 * device type conversion changes values, remapping some legacy API kinds to plugin types and
 * subtypes.
 */
using System;
using System.Linq;
using EnergyApiModule = HomeSeerAPI.EnergyAPIModule;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Energy;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Events;
using HomeSeerAPI;
using HSDeviceType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo;
using PluginSdkDevices = HomeSeer.PluginSdk.Devices;
using PluginSdkEvents = HomeSeer.PluginSdk.Events;
using IPlugInAPI = HomeSeerAPI.IPlugInAPI;

namespace ZenmeTo
{
    public static class PluginLegacyTypeUtil
    {
        /// <summary>
        /// Converts Plugin SDK device type to legacy device type.
        /// </summary>
        /// <param name="deviceTypeInfo">The device type info object to convert.</param>
        public static HSDeviceType ToLegacyType(this TypeInfo deviceTypeInfo)
        {
            // Casts ApiType by its number and does no remapping. A TypeInfo that ToModernType
            // produced from a U10 device therefore converts back as Plug_In with the new Type, not
            // as the original U10 values.
            return new HSDeviceType
            {
                Device_API = (HSDeviceType.eDeviceAPI)deviceTypeInfo.ApiType,
                Device_Type = deviceTypeInfo.Type,
                Device_SubType = deviceTypeInfo.SubType,
                Device_SubType_Description = deviceTypeInfo.SubTypeDescription
            };
        }

        /// <summary>
        /// Converts legacy device type to Plugin SDK device type.
        /// </summary>
        /// <param name="deviceTypeInfo">The device type info object to convert.</param>
        public static TypeInfo ToModernType(this HSDeviceType deviceTypeInfo)
        {
            // Starts from a direct numeric copy of all four fields. The steps below only overwrite
            // some of them for certain legacy API kinds.
            var retVal = new TypeInfo
            {
                ApiType = (PluginSdkDevices.Identification.EApiType)deviceTypeInfo.Device_API,
                Type = deviceTypeInfo.Device_Type,
                SubType = deviceTypeInfo.Device_SubType,
                SubTypeDescription = deviceTypeInfo.Device_SubType_Description
            };

            // These three kinds return the direct copy. Any other kind without a case in the
            // switch below also returns the direct copy at the end.
            if (deviceTypeInfo.Device_API == HSDeviceType.eDeviceAPI.Y10
                || deviceTypeInfo.Device_API == HSDeviceType.eDeviceAPI.Jpb
                || deviceTypeInfo.Device_API == HSDeviceType.eDeviceAPI.Plug_In)
            {
                // Device is already in the new API; no need to convert
                return retVal;
            }

            switch (deviceTypeInfo.Device_API)
            {
                case HSDeviceType.eDeviceAPI.U10:
                    {
                        // Every U10 device becomes a Plug_In device.
                        retVal.ApiType = EApiType.Plug_In;
                        // SMS is the type a U10 device keeps when its Device_Type matches none of
                        // the cases below, and its SubType then stays as copied. Example:
                        // Device_Type 7 gives Type SMS.
                        retVal.Type = (int)EPluginApiType.SMS;

                        // Device_Type values 1 to 5 each give GeneralIO with a fixed subtype that
                        // replaces the copied SubType. Example: Device_Type 3 gives Type GeneralIO
                        // and SubType Relay.
                        switch (deviceTypeInfo.Device_Type)
                        {
                            case 2:
                                retVal.Type = (int)EPluginApiType.GeneralIO;
                                retVal.SubType = (int)EGeneralIOType.InputBoolean;
                                break;
                            case 5:
                                retVal.Type = (int)EPluginApiType.GeneralIO;
                                retVal.SubType = (int)EGeneralIOType.InputString;
                                break;
                            case 4:
                                retVal.Type = (int)EPluginApiType.GeneralIO;
                                retVal.SubType = (int)EGeneralIOType.InputRange;
                                break;
                            case 3:
                                retVal.Type = (int)EPluginApiType.GeneralIO;
                                retVal.SubType = (int)EGeneralIOType.Relay;
                                break;
                            case 1:
                                retVal.Type = (int)EPluginApiType.GeneralIO;
                                retVal.SubType = (int)EGeneralIOType.OutputBoolean;
                                break;
                        }
                        break;
                    }
                case HSDeviceType.eDeviceAPI.X10:
                    {
                        // Only the API kind and Type change; Device_SubType stays as copied.
                        retVal.ApiType = EApiType.Plug_In;
                        retVal.Type = (int)EPluginApiType.X10;
                        break;
                    }
                case HSDeviceType.eDeviceAPI.Visonic:
                    {
                        retVal.ApiType = EApiType.Plug_In;
                        // Every Visonic device gets this Type. SubType is replaced only for the
                        // Device_Type values handled below, and any other value keeps the copied
                        // SubType.
                        retVal.Type = (int)EPluginApiType.Visonic;

                        switch (deviceTypeInfo.Device_Type)
                        {
                            case 4:
                                retVal.SubType = (int)EVisonicType.Smoke;
                                break;
                            case 5:
                                retVal.SubType = (int)EVisonicType.Motion;
                                break;
                            case 8:
                                retVal.SubType = (int)EVisonicType.Tamper;
                                break;
                            case 3:
                                retVal.SubType = (int)EVisonicType.MiniDoor;
                                break;
                            case 9:
                                retVal.SubType = (int)EVisonicType.Fob;
                                break;
                            case 1:
                                retVal.SubType = (int)EVisonicType.Remote;
                                break;
                            case 6:
                                // For Device_Type 6, Device_SubType chooses an
                                // EVisonicTemperatureType value, which is stored in SubType as an
                                // int. Example: Device_SubType 13 gives PanelCurrent. An unmatched
                                // Device_SubType keeps the copied number.
                                switch (deviceTypeInfo.Device_SubType)
                                {
                                    case 10:
                                        retVal.SubType = (int)EVisonicTemperatureType.ExternalWireless;
                                        break;
                                    case 13:
                                        retVal.SubType = (int)EVisonicTemperatureType.PanelCurrent;
                                        break;
                                    case 2:
                                        retVal.SubType = (int)EVisonicTemperatureType.MotionCurrent;
                                        break;
                                    case 8:
                                        retVal.SubType = (int)EVisonicTemperatureType.MotionMaximum;
                                        break;
                                    case 12:
                                        retVal.SubType = (int)EVisonicTemperatureType.WirelessCurrent;
                                        break;
                                    case 11:
                                        retVal.SubType = (int)EVisonicTemperatureType.WirelessMinimum;
                                        break;
                                    case 7:
                                        retVal.SubType = (int)EVisonicTemperatureType.MotionMinimum;
                                        break;
                                    case 1:
                                        retVal.SubType = (int)EVisonicTemperatureType.ExternalPanel;
                                        break;
                                    case 9:
                                        retVal.SubType = (int)EVisonicTemperatureType.WirelessMaximum;
                                        break;
                                }
                            break;
                            case 2:
                                // For Device_Type 2, Device_SubType 0 or 1 gives Siren and 5 gives
                                // TempAlert. Any other Device_SubType keeps the copied value.
                                if (deviceTypeInfo.Device_SubType == 1 || deviceTypeInfo.Device_SubType == 0)
                                    retVal.SubType = (int) EVisonicType.Siren;
                                else if (deviceTypeInfo.Device_SubType == 5)
                                    retVal.SubType = (int) EVisonicType.TempAlert;
                                retVal.Type = (int)EPluginApiType.Visonic;
                                break;
                        }
                    break;
                    }
            }

            return retVal;
        }

        #region Constants

        /// <summary>
        /// Casts by numeric value, so each legacy edition maps to the modern member with the same
        /// number.
        /// </summary>
        public static editions ToModernType(this HomeSeerAPI.Enums.editions inEditions)
        {
            return (editions)inEditions;
        }

        #endregion

        #region Energy

        /// <summary>
        /// Direction goes through the constructor and the other fields through the initializer.
        /// Direction and Device are cast by number, and the numeric fields are copied unchanged.
        /// </summary>
        public static EnergyApiModule.EnergyData ToLegacyType(this EnergyData data)
        {
            var retVal = new EnergyApiModule.EnergyData((EnergyApiModule.enumEnergyDirection)data.Direction)
            {
                Rate = data.Rate,
                dvRef = data.dvRef,
                Amount = data.Amount,
                Duration = data.Duration,
                ID = data.ID,
                UserCode = data.UserCode,
                Amount_End = data.Amount_End,
                Amount_Start = data.Amount_Start,
                Device = (EnergyApiModule.enumEnergyDevice)data.Device
            };
            return retVal;
        }

        /// <summary>
        /// Mirrors the legacy conversion above: the same fields are copied and the same two enums
        /// are cast by number.
        /// </summary>
        public static EnergyData ToModernType(this EnergyApiModule.EnergyData data)
        {
            var retVal = new EnergyData((enumEnergyDirection)data.Direction)
            {
                Rate = data.Rate,
                dvRef = data.dvRef,
                Amount = data.Amount,
                Duration = data.Duration,
                ID = data.ID,
                UserCode = data.UserCode,
                Amount_End = data.Amount_End,
                Amount_Start = data.Amount_Start,
                Device = (enumEnergyDevice)data.Device
            };
            return retVal;
        }

        /// <summary>
        /// Only this direction exists for the device enum alone. It is the same numeric cast used
        /// for the Device field above.
        /// </summary>
        public static EnergyApiModule.enumEnergyDevice ToLegacyType(this enumEnergyDevice ine)
        {
            return (EnergyApiModule.enumEnergyDevice)ine;
        }

        /// <summary>
        /// A field-for-field copy with no enum casts, so the modern and legacy field types must be
        /// assignable to each other.
        /// </summary>
        public static EnergyApiModule.EnergyCalcData ToLegacyType(this EnergyCalcData inecd)
        {
            var retVal = new EnergyApiModule.EnergyCalcData
            {
                Name = inecd.Name,
                Range = inecd.Range,
                mvAmount = inecd.mvAmount,
                mvCost = inecd.mvCost,
                LateDate = inecd.LateDate,
                RoundDay = inecd.RoundDay,
                StartBack = inecd.StartBack
            };

            return retVal;
        }

        /// <summary>
        /// Mirrors the legacy calc-data conversion, copying the same seven fields.
        /// </summary>
        public static EnergyCalcData ToModernType(this EnergyApiModule.EnergyCalcData inecd)
        {
            var retVal = new EnergyCalcData
            {
                Name = inecd.Name,
                Range = inecd.Range,
                mvAmount = inecd.mvAmount,
                mvCost = inecd.mvCost,
                LateDate = inecd.LateDate,
                RoundDay = inecd.RoundDay,
                StartBack = inecd.StartBack
            };

            return retVal;
        }

        /// <summary>
        /// The three interval fields are cast by number to the legacy eGraphInterval. All other
        /// fields are assigned as they are.
        /// </summary>
        public static EnergyApiModule.EnergyGraphData ToLegacyType(this EnergyGraphData inegd)
        {
            var retVal = new EnergyApiModule.EnergyGraphData
            {
                Name = inegd.Name,
                ID = inegd.ID,
                Width = inegd.Width,
                dvRefs = inegd.dvRefs,
                Height = inegd.Height,
                Timespan = inegd.Timespan,
                YAxis = inegd.YAxis,
                GoBack = inegd.GoBack,
                StartDate = inegd.StartDate,
                EndDate = inegd.EndDate,
                FirstOf = inegd.FirstOf,
                IsLocked = inegd.IsLocked,
                IsVisible = inegd.IsVisible,
                DynamicCalc = inegd.DynamicCalc,
                MobileWidth = inegd.MobileWidth,
                MobileHeight = inegd.MobileHeight,
                DefaultGraph = inegd.DefaultGraph,
                AdditionalParameters = inegd.AdditionalParameters,
                Type = inegd.Type,
                Interval = (EnergyApiModule.eGraphInterval)inegd.Interval,
                gbInterval = (EnergyApiModule.eGraphInterval)inegd.gbInterval,
                tsInterval = (EnergyApiModule.eGraphInterval)inegd.tsInterval,
            };
            return retVal;
        }

        /// <summary>
        /// Mirrors the legacy graph conversion, with the three intervals cast back to the SDK
        /// eGraphInterval.
        /// </summary>
        public static EnergyGraphData ToModernType(this EnergyApiModule.EnergyGraphData inegd)
        {
            var retVal = new EnergyGraphData
            {
                Name = inegd.Name,
                ID = inegd.ID,
                Width = inegd.Width,
                dvRefs = inegd.dvRefs,
                Height = inegd.Height,
                Timespan = inegd.Timespan,
                YAxis = inegd.YAxis,
                GoBack = inegd.GoBack,
                StartDate = inegd.StartDate,
                EndDate = inegd.EndDate,
                FirstOf = inegd.FirstOf,
                IsLocked = inegd.IsLocked,
                IsVisible = inegd.IsVisible,
                DynamicCalc = inegd.DynamicCalc,
                MobileWidth = inegd.MobileWidth,
                MobileHeight = inegd.MobileHeight,
                DefaultGraph = inegd.DefaultGraph,
                AdditionalParameters = inegd.AdditionalParameters,
                Type = inegd.Type,
                Interval = (eGraphInterval)inegd.Interval,
                gbInterval = (eGraphInterval)inegd.gbInterval,
                tsInterval = (eGraphInterval)inegd.tsInterval,
            };
            return retVal;
        }

        #endregion

        #region Events
        /// <summary>
        /// The action and condition counts are copied, not recomputed from the collections, so they
        /// keep whatever values the source holds.
        /// </summary>
        public static strEventGroupData ToLegacyType(this EventGroupData inegd)
        {
            var retVal = new strEventGroupData
            {
                GroupName = inegd.GroupName,
                GroupID = inegd.GroupID,
                Global_Actions = inegd.Global_Actions,
                Global_Conditions = inegd.Global_Conditions,
                Global_Actions_Count = inegd.Global_Actions_Count,
                Global_Conditions_Count = inegd.Global_Conditions_Count
            };

            return retVal;
        }

        /// <summary>
        /// Mirrors the group conversion above, field for field.
        /// </summary>
        public static EventGroupData ToModernType(this strEventGroupData inegd)
        {
            var retVal = new EventGroupData
            {
                GroupName = inegd.GroupName,
                GroupID = inegd.GroupID,
                Global_Actions = inegd.Global_Actions,
                Global_Conditions = inegd.Global_Conditions,
                Global_Actions_Count = inegd.Global_Actions_Count,
                Global_Conditions_Count = inegd.Global_Conditions_Count
            };

            return retVal;
        }

        /// <summary>
        /// Trigger_Groups is converted element by element into a new array with the trigger group
        /// ToLegacyType. Because Select is used, a null Trigger_Groups throws
        /// ArgumentNullException. Last_Triggered is copied in this direction.
        /// </summary>
        public static strEventData ToLegacyType(this EventData ined)
        {
            var retVal = new strEventData
            {
                Event_Ref = ined.Event_Ref,
                Event_Name = ined.Event_Name,
                Event_Type = ined.Event_Type,
                GroupID = ined.GroupID,
                GroupName = ined.GroupName,
                UserNote = ined.UserNote,
                Actions = ined.Actions,
                Action_Count = ined.Action_Count,
                Retrigger_Delay = ined.Retrigger_Delay,
                Trigger_Count = ined.Trigger_Count,
                Trigger_Groups = ined.Trigger_Groups.Select(etgd => etgd.ToLegacyType()).ToArray(),
                Flag_Enabled = ined.Flag_Enabled,
                Flag_Security = ined.Flag_Security,
                Flag_Delayed_Event = ined.Flag_Delayed_Event,
                Flag_Priority_Event = ined.Flag_Priority_Event,
                Flag_Include_in_Powerfail = ined.Flag_Include_in_Powerfail,
                Flag_Do_Not_Log = ined.Flag_Do_Not_Log,
                Flag_Delete_After_Trigger = ined.Flag_Delete_After_Trigger,
                Last_Triggered = ined.Last_Triggered
            };
            return retVal;
        }

        /// <summary>
        /// Last_Triggered is not copied in this direction, so it keeps the default value of
        /// EventData. Trigger groups are converted with the matching ToModernType.
        /// </summary>
        public static EventData ToModernType(this strEventData ined)
        {
            var retVal = new EventData
            {
                Event_Ref = ined.Event_Ref,
                Event_Name = ined.Event_Name,
                Event_Type = ined.Event_Type,
                GroupID = ined.GroupID,
                GroupName = ined.GroupName,
                UserNote = ined.UserNote,
                Actions = ined.Actions,
                Action_Count = ined.Action_Count,
                Retrigger_Delay = ined.Retrigger_Delay,
                Trigger_Count = ined.Trigger_Count,
                Trigger_Groups = ined.Trigger_Groups.Select(etgd => etgd.ToModernType()).ToArray(),
                Flag_Enabled = ined.Flag_Enabled,
                Flag_Security = ined.Flag_Security,
                Flag_Delayed_Event = ined.Flag_Delayed_Event,
                Flag_Priority_Event = ined.Flag_Priority_Event,
                Flag_Include_in_Powerfail = ined.Flag_Include_in_Powerfail,
                Flag_Do_Not_Log = ined.Flag_Do_Not_Log,
                Flag_Delete_After_Trigger = ined.Flag_Delete_After_Trigger
            };
            return retVal;
        }

        /// <summary>
        /// The Triggers value is assigned as it is; only the group wrapper changes type.
        /// </summary>
        public static strEventTriggerGroupData ToLegacyType(this EventTriggerGroupData inetgd)
        {
            var retVal = new strEventTriggerGroupData
            {
                Triggers = inetgd.Triggers,
                GroupNumber = inetgd.GroupNumber
            };

            return retVal;
        }

        /// <summary>
        /// The reverse of the conversion above, with the same two fields.
        /// </summary>
        public static EventTriggerGroupData ToModernType(this strEventTriggerGroupData inetgd)
        {
            var retVal = new EventTriggerGroupData
            {
                Triggers = inetgd.Triggers,
                GroupNumber = inetgd.GroupNumber
            };

            return retVal;
        }

        #endregion

        #region IPlugInAPI Related

        #region Events
        /// <summary>
        /// Copies the six identifying fields of a trigger or action reference one to one.
        /// </summary>
        public static IPlugInAPI.strTrigActInfo ToLegacyType(this TrigActInfo intai)
        {
            var retVal = new IPlugInAPI.strTrigActInfo
            {
                evRef = intai.evRef,
                Instance = intai.Instance,
                DataIn = intai.DataIn,
                UID = intai.UID,
                TANumber = intai.TANumber,
                SubTANumber = intai.SubTANumber,
            };
            return retVal;
        }

        /// <summary>
        /// The reverse of the conversion above, with the same six fields.
        /// </summary>
        public static TrigActInfo ToModernType(this IPlugInAPI.strTrigActInfo intai)
        {
            var retVal = new TrigActInfo
            {
                evRef = intai.evRef,
                Instance = intai.Instance,
                DataIn = intai.DataIn,
                UID = intai.UID,
                TANumber = intai.TANumber,
                SubTANumber = intai.SubTANumber,
            };
            return retVal;
        }
        #endregion

        #region Status

        /// <summary>
        /// StatusText goes to sStatus, and Status is cast by number to the legacy status enum.
        /// </summary>
        public static IPlugInAPI.strInterfaceStatus ToLegacyType(this PluginStatus inis)
        {
            var retVal = new IPlugInAPI.strInterfaceStatus
            {
                sStatus = inis.StatusText,
                intStatus = (IPlugInAPI.enumInterfaceStatus)inis.Status
            };
            return retVal;
        }

        /// <summary>
        /// Builds the SDK status through its constructor, casting the legacy status number to
        /// StatusType.
        /// </summary>
        public static PluginStatus ToModernType(this IPlugInAPI.strInterfaceStatus inis)
        {
            return new PluginStatus((PluginStatus.StatusType)inis.intStatus, inis.sStatus);
        }
        #endregion

        #region Update
        /// <summary>
        /// The nested trigger info is converted with the TrigActInfo ToLegacyType from the Events
        /// region.
        /// </summary>
        public static IPlugInAPI.strMultiReturn ToLegacyType(this PluginSdkDevices.EventUpdateReturnData inmr)
        {
            var retVal = new HomeSeerAPI.IPlugInAPI.strMultiReturn
            {
                sResult = inmr.Result,
                DataOut = inmr.DataOut,
                TrigActInfo = inmr.TrigActInfo.ToLegacyType()
            };
            return retVal;
        }

        /// <summary>
        /// The nested trigger info is converted back with the matching ToModernType.
        /// </summary>
        public static PluginSdkDevices.EventUpdateReturnData ToModernType(this IPlugInAPI.strMultiReturn inmr)
        {
            var retVal = new HomeSeer.PluginSdk.Devices.EventUpdateReturnData
            {
                Result = inmr.sResult,
                DataOut = inmr.DataOut,
                TrigActInfo = inmr.TrigActInfo.ToModernType()
            };
            return retVal;
        }
        #endregion

        #endregion
    }
}
