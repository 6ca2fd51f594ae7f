// Stands in for the tenGlobalMethods helper library (class ten) the user scripts call: names, on/off/dim/toggle, categories and saved device states, through the hs or valbedex object handed in.
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Logging;
using HomeSeerAPI;
using HomeSeerAPI.CAPI;

namespace tenGlobalMethods
{
    /// <summary>
    /// Helpers shared by the scripts. Methods that act on devices return "" on success, else the reasons that failed.
    /// A category argument names a category; the refs in it are taken from the application's category lists.
    /// </summary>
    public static class ten
    {
        private const string LogSource = "tenGlobalMethods";

        #region Full names

        /// <summary>Location2, Location and Name joined by single spaces: the full name the application's own lookups match.</summary>
        private static string FullName(string location2, string location, string name)
        {
            return string.Join(" ", new[] { location2, location, name }.Select(s => (s ?? "").Trim()).Where(s => s != ""));
        }

        private static string FullName(AbstractHsDevice d)
        {
            return FullName(d.Location2, d.Location, d.Name);
        }

        /// <summary>Case and runs of spaces ignored, as the application compares names.</summary>
        private static bool SameName(string a, string b)
        {
            return string.Equals(string.Join(" ", (a ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)),
                                 string.Join(" ", (b ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)), StringComparison.OrdinalIgnoreCase);
        }

        private static bool MatchesFullName(AbstractHsDevice d, string fullName)
        {
            return SameName(FullName(d), fullName) || SameName(FullName(d.Location, d.Location2, d.Name), fullName);
        }

        /// <summary>
        /// The ref of the device with the full name DeviceFullname or, when FeatureFullname is given, of that device's feature
        /// with that full name (with FeatureNameOnly, with that name alone). -1 when there is none.
        /// </summary>
        public static int GetFeatureRefByFullname(IHSApplication hs, string DeviceFullname, string FeatureFullname = "", bool FeatureNameOnly = false)
        {
            if (hs == null || string.IsNullOrWhiteSpace(DeviceFullname)) return -1;
            // The application object hands out the plug-in API too; through its device tree the match is exact.
            var valbedex = hs as IHsController;
            if (valbedex != null) return FindRef(valbedex, DeviceFullname, FeatureFullname, FeatureNameOnly);
            int devRef = hs.GetDeviceRefByName(DeviceFullname);
            if (devRef < 1 || string.IsNullOrWhiteSpace(FeatureFullname)) return devRef;
            int featRef = hs.GetDeviceRefByName(FeatureFullname);
            return featRef > 0 && hs.GetDeviceParentRefByRef(featRef) == devRef ? featRef : -1;
        }

        private static int FindRef(IHsController valbedex, string deviceFullname, string featureFullname, bool featureNameOnly)
        {
            foreach (int devRef in valbedex.GetAllDeviceRefs())
            {
                HsDevice dev = valbedex.GetDeviceByRef(devRef);
                if (dev == null || !MatchesFullName(dev, deviceFullname)) continue;
                if (string.IsNullOrWhiteSpace(featureFullname)) return devRef;
                // Devices may share a full name: the next one is searched when this one lacks the feature.
                foreach (int featRef in dev.AssociatedDevices)
                {
                    HsFeature feat = valbedex.GetFeatureByRef(featRef);
                    if (feat == null) continue;
                    if (featureNameOnly ? SameName(feat.Name, featureFullname) : MatchesFullName(feat, featureFullname)) return featRef;
                }
            }
            return -1;
        }

        /// <summary>
        /// {device full name, feature full name} for a feature's ref; {device full name, ""} for a device's ref;
        /// {"", ""} for an unknown ref, {"", feature full name} for a feature without exactly one parent.
        /// </summary>
        public static string[] GetFullnameByRef(IHsController valbedex, int DevRef)
        {
            AbstractHsDevice d = null;
            try
            {
                if (valbedex.IsRefDevice(DevRef)) d = valbedex.GetDeviceByRef(DevRef);
                else d = (AbstractHsDevice)valbedex.GetFeatureByRef(DevRef) ?? valbedex.GetDeviceByRef(DevRef);
            }
            catch (Exception)
            {
                d = null;
            }
            if (d == null)
            {
                valbedex.WriteLog(ELogType.Error, "GetFullnameByRef: DevRef " + DevRef + " not found", LogSource);
                return new[] { "", "" };
            }
            if (valbedex.IsRefDevice(d.Ref)) return new[] { FullName(d), "" };
            if (d.Relationship != ERelationship.Feature || d.AssociatedDevices.Count != 1)
            {
                valbedex.WriteLog(ELogType.Error, "GetFullnameByRef: DevRef " + DevRef + " is a feature without exactly one device", LogSource);
                return new[] { "", FullName(d) };
            }
            HsDevice root = valbedex.GetDeviceByRef(d.AssociatedDevices.First());
            return new[] { root == null ? "" : FullName(root), FullName(d) };
        }

        #endregion

        #region Categories and ref lists

        /// <summary>The refs in every category with this name (case ignored); an empty list when there is none.</summary>
        public static List<int> GetRefsByCategoryName(IHsController valbedex, string CategoryName)
        {
            var refs = new List<int>();
            foreach (KeyValuePair<string, string> cat in AllCategories(valbedex))
            {
                if (!SameName(cat.Value, CategoryName)) continue;
                List<int> catRefs = valbedex.GetRefsByCategoryId(cat.Key);
                if (catRefs != null) refs.AddRange(catRefs.Where(r => !refs.Contains(r)));
            }
            return refs;
        }

        /// <summary>The names of the categories that hold the ref; an empty list when none does.</summary>
        public static List<string> GetCategoriesByRef(IHsController valbedex, int DevRef)
        {
            var names = new List<string>();
            foreach (KeyValuePair<string, string> cat in AllCategories(valbedex))
            {
                List<int> catRefs = valbedex.GetRefsByCategoryId(cat.Key);
                if (catRefs != null && catRefs.Contains(DevRef)) names.Add(cat.Value);
            }
            return names;
        }

        private static Dictionary<string, string> AllCategories(IHsController valbedex)
        {
            try
            {
                return valbedex.GetAllCategories() ?? new Dictionary<string, string>();
            }
            catch (Exception)
            {
                return new Dictionary<string, string>();
            }
        }

        private static List<int> RefsInCategories(IHsController valbedex, IEnumerable<string> categories)
        {
            var refs = new List<int>();
            foreach (string cat in categories ?? new string[0])
                refs = GetRefsInEitherList(refs, GetRefsByCategoryName(valbedex, cat));
            return refs;
        }

        /// <summary>The refs that stand in both lists, each once, in the first list's order.</summary>
        public static List<int> GetRefsInBothLists(List<int> List1, List<int> List2)
        {
            if (List1 == null || List2 == null) return new List<int>();
            return List1.Where(List2.Contains).Distinct().ToList();
        }

        /// <summary>The refs that stand in either list, each once.</summary>
        public static List<int> GetRefsInEitherList(List<int> List1, List<int> List2)
        {
            return (List1 ?? new List<int>()).Concat(List2 ?? new List<int>()).Distinct().ToList();
        }

        #endregion

        #region On, off, dim and toggle through the plug-in API

        /// <summary>
        /// The control of the use On or Off; with TryControlLabel, where no control has that use, the first single-value
        /// control whose label holds the word ON / OFF. Null when there is none.
        /// </summary>
        private static StatusControl GetControl(IHsController valbedex, int featureRef, bool turnOn, bool tryControlLabel)
        {
            List<StatusControl> controls;
            try
            {
                controls = valbedex.GetStatusControlsByRef(featureRef);
            }
            catch (Exception)
            {
                controls = null;
            }
            if (controls == null) return null;
            EControlUse use = turnOn ? EControlUse.On : EControlUse.Off;
            StatusControl sc = controls.FirstOrDefault(c => c.ControlUse == use);
            if (sc != null || !tryControlLabel) return sc;
            string word = turnOn ? " ON " : " OFF ";
            return controls.FirstOrDefault(c => !c.IsRange && (" " + (c.GetLabelForValue(c.TargetValue) ?? c.Label ?? "").ToUpper() + " ").Contains(word));
        }

        private static double GetValue(IHsController valbedex, int devRef)
        {
            return Convert.ToDouble(valbedex.GetPropertyByRef(devRef, EProperty.Value));
        }

        private static string SendValue(IHsController valbedex, int devRef, double value)
        {
            return valbedex.SendControlForFeatureByValue(devRef, value) ? "" : "Ref " + devRef + ": no control took value " + value + "; ";
        }

        /// <summary>Sends the On or Off control. A ref without one is an error alone, and is passed over in a list.</summary>
        private static string SetOnOff(IHsController valbedex, int devRef, bool turnOn, bool checkFirst, bool tryControlLabel, bool inList)
        {
            StatusControl sc = GetControl(valbedex, devRef, turnOn, tryControlLabel);
            if (sc == null) return inList ? "" : "Ref " + devRef + ": no " + (turnOn ? "On" : "Off") + " control; ";
            // CheckFirst: a device already in the asked state is left alone.
            if (checkFirst && IsOff(valbedex, devRef) != turnOn) return "";
            double value = sc.IsRange ? (turnOn ? sc.TargetRange.Max : sc.TargetRange.Min) : sc.TargetValue;
            return SendValue(valbedex, devRef, value);
        }

        private static string SetOnOff(IHsController valbedex, List<int> refs, bool turnOn, bool checkFirst, bool tryControlLabel)
        {
            return string.Concat((refs ?? new List<int>()).Distinct().Select(r => SetOnOff(valbedex, r, turnOn, checkFirst, tryControlLabel, true)));
        }

        private static string SetOnOff(IHsController valbedex, string[] categories, bool turnOn, bool checkFirst, bool tryControlLabel)
        {
            List<int> refs = RefsInCategories(valbedex, categories);
            if (refs.Count == 0) return "No devices in category " + string.Join(", ", categories ?? new string[0]) + "; ";
            return SetOnOff(valbedex, refs, turnOn, checkFirst, tryControlLabel);
        }

        public static string DeviceOn(IHsController valbedex, int DevRef, bool CheckFirst = false, bool TryControlLabel = false)
        {
            return SetOnOff(valbedex, DevRef, true, CheckFirst, TryControlLabel, false);
        }

        public static string DeviceOn(IHsController valbedex, string Category, bool CheckFirst = false, bool TryControlLabel = false)
        {
            return SetOnOff(valbedex, new[] { Category }, true, CheckFirst, TryControlLabel);
        }

        public static string DeviceOn(IHsController valbedex, string[] Categories, bool CheckFirst = false, bool TryControlLabel = false)
        {
            return SetOnOff(valbedex, Categories, true, CheckFirst, TryControlLabel);
        }

        public static string DeviceOn(IHsController valbedex, List<int> Refs, bool CheckFirst = false, bool TryControlLabel = false)
        {
            return SetOnOff(valbedex, Refs, true, CheckFirst, TryControlLabel);
        }

        public static string DeviceOff(IHsController valbedex, int DevRef, bool CheckFirst = false, bool TryControlLabel = false)
        {
            return SetOnOff(valbedex, DevRef, false, CheckFirst, TryControlLabel, false);
        }

        public static string DeviceOff(IHsController valbedex, string Category, bool CheckFirst = false, bool TryControlLabel = false)
        {
            return SetOnOff(valbedex, new[] { Category }, false, CheckFirst, TryControlLabel);
        }

        public static string DeviceOff(IHsController valbedex, string[] Categories, bool CheckFirst = false, bool TryControlLabel = false)
        {
            return SetOnOff(valbedex, Categories, false, CheckFirst, TryControlLabel);
        }

        public static string DeviceOff(IHsController valbedex, List<int> Refs, bool CheckFirst = false, bool TryControlLabel = false)
        {
            return SetOnOff(valbedex, Refs, false, CheckFirst, TryControlLabel);
        }

        /// <summary>Sends Level to every device of the category that has a Dim control taking it; the others are passed over.</summary>
        public static string DeviceDim(IHsController valbedex, string Category, double Level)
        {
            List<int> refs = GetRefsByCategoryName(valbedex, Category);
            if (refs.Count == 0) return "No devices in category " + Category + "; ";
            string rc = "";
            foreach (int r in refs)
            {
                List<StatusControl> controls;
                try
                {
                    controls = valbedex.GetStatusControlsByRef(r);
                }
                catch (Exception)
                {
                    controls = null;
                }
                if (controls != null && controls.Any(c => c.ControlUse == EControlUse.Dim && c.IsValueInRange(Level))) rc += SendValue(valbedex, r, Level);
            }
            return rc;
        }

        /// <summary>True when the value is that of the Off control (0 where there is none) or the ref is unknown.</summary>
        public static bool IsOff(IHsController valbedex, int DevRef)
        {
            double value;
            try
            {
                value = GetValue(valbedex, DevRef);
            }
            catch (Exception)
            {
                return true;
            }
            StatusControl off = GetControl(valbedex, DevRef, false, false);
            return off != null ? off.IsValueInRange(value) : value == 0;
        }

        /// <summary>True when every device of the categories that has an On or Off control is off.</summary>
        public static bool AreAllOff(IHsController valbedex, string[] Categories)
        {
            foreach (int r in RefsInCategories(valbedex, Categories))
            {
                if (GetControl(valbedex, r, true, false) == null && GetControl(valbedex, r, false, false) == null) continue;
                if (!IsOff(valbedex, r)) return false;
            }
            return true;
        }

        /// <summary>Sends OnValue when the device's value is OffValue, else OffValue.</summary>
        public static string ToggleDevice(IHsController valbedex, int DevRef, double OffValue = 0, double OnValue = 255)
        {
            double value;
            try
            {
                value = GetValue(valbedex, DevRef);
            }
            catch (Exception ex)
            {
                return "Ref " + DevRef + ": " + ex.Message + "; ";
            }
            return SendValue(valbedex, DevRef, value == OffValue ? OnValue : OffValue);
        }

        /// <summary>Sends the On control when the device is off, else the Off control.</summary>
        public static string ToggleDeviceOnOff(IHsController valbedex, int DevRef)
        {
            return IsOff(valbedex, DevRef) ? DeviceOn(valbedex, DevRef) : DeviceOff(valbedex, DevRef);
        }

        #endregion

        #region On, off and toggle through the application API's control pairs

        private static string Handle(IHSApplication hs, CAPIControl cc)
        {
            CAPIControlResponse response = hs.CAPIControlHandler(cc);
            return response == CAPIControlResponse.All_Success ? "" : "Ref " + cc.Ref + ": control " + cc.Label + " gave " + response + "; ";
        }

        private static string SetOnOff(IHSApplication hs, int devRef, bool turnOn, bool inList)
        {
            CAPIControl cc = hs.CAPIGetSingleControlByUse(devRef, turnOn ? ePairControlUse._On : ePairControlUse._Off);
            if (cc == null) return inList ? "" : "Ref " + devRef + ": no " + (turnOn ? "On" : "Off") + " control; ";
            return Handle(hs, cc);
        }

        public static string DeviceOn(IHSApplication hs, int DevRef)
        {
            return SetOnOff(hs, DevRef, true, false);
        }

        public static string DeviceOn(IHSApplication hs, List<int> Refs)
        {
            return string.Concat((Refs ?? new List<int>()).Distinct().Select(r => SetOnOff(hs, r, true, true)));
        }

        public static string DeviceOff(IHSApplication hs, int DevRef)
        {
            return SetOnOff(hs, DevRef, false, false);
        }

        public static string DeviceOff(IHSApplication hs, List<int> Refs)
        {
            return string.Concat((Refs ?? new List<int>()).Distinct().Select(r => SetOnOff(hs, r, false, true)));
        }

        /// <summary>Hands on the control for OnValue when the device's value is OffValue, else the control for OffValue.</summary>
        public static string ToggleDevice(IHSApplication hs, int DevRef, double OffValue = 0, double OnValue = 255)
        {
            double target = hs.DeviceValueEx(DevRef) == OffValue ? OnValue : OffValue;
            CAPIControl[] controls = hs.CAPIGetControl(DevRef) ?? new CAPIControl[0];
            CAPIControl cc = controls.FirstOrDefault(c => c != null && c.Range == null && c.ControlValue == target)
                             ?? controls.FirstOrDefault(c => c != null && c.Range != null && c.Range.RangeStart <= target && target <= c.Range.RangeEnd);
            if (cc == null) return "Ref " + DevRef + ": no control for value " + target + "; ";
            cc.ControlValue = target;
            return Handle(hs, cc);
        }

        /// <summary>Hands on the On control when the device is off (its value is the Off control's, or 0), else the Off control.</summary>
        public static string ToggleDeviceOnOff(IHSApplication hs, int DevRef)
        {
            CAPIControl off = hs.CAPIGetSingleControlByUse(DevRef, ePairControlUse._Off);
            bool isOff = off != null ? hs.DeviceValueEx(DevRef) == off.ControlValue : hs.IsOff(DevRef);
            return isOff ? DeviceOn(hs, DevRef) : DeviceOff(hs, DevRef);
        }

        #endregion

        #region Saved device states

        // The states saved under a name are kept in the application's global variable of that name, as ref -> value.
        // A save adds the refs not yet saved under the name: what was saved first is what a restore brings back.

        public static string SaveDeviceStates(IHsController valbedex, string SaveName, string Category)
        {
            return SaveDeviceStates(valbedex, SaveName, new[] { Category });
        }

        public static string SaveDeviceStates(IHsController valbedex, string SaveName, string[] Categories)
        {
            return SaveDeviceStates(valbedex, SaveName, RefsInCategories(valbedex, Categories));
        }

        public static string SaveDeviceStates(IHsController valbedex, string SaveName, List<int> Refs)
        {
            if (string.IsNullOrWhiteSpace(SaveName)) return "No save name given; ";
            valbedex.CreateVar(SaveName);
            var states = valbedex.GetVar(SaveName) as Dictionary<int, double> ?? new Dictionary<int, double>();
            string rc = "";
            foreach (int r in (Refs ?? new List<int>()).Distinct())
            {
                // A device without controls can't be set back, so it isn't saved.
                if (states.ContainsKey(r) || valbedex.GetStatusControlCountByRef(r) < 1) continue;
                try
                {
                    states[r] = GetValue(valbedex, r);
                }
                catch (Exception ex)
                {
                    rc += "Ref " + r + ": " + ex.Message + "; ";
                }
            }
            return valbedex.SaveVar(SaveName, states) + rc;
        }

        /// <summary>Sends each saved device its saved value; with RemoveAfterRestore the saved states are then removed.</summary>
        public static string RestoreDeviceStates(IHsController valbedex, string SaveName, bool RemoveAfterRestore = false)
        {
            var states = valbedex.GetVar(SaveName) as Dictionary<int, double>;
            if (states == null) return "No device states saved as " + SaveName + "; ";
            string rc = string.Concat(states.Select(s => SendValue(valbedex, s.Key, s.Value)));
            if (RemoveAfterRestore) valbedex.DeleteVar(SaveName);
            return rc;
        }

        public static string RemoveDeviceStates(IHsController valbedex, string SaveName)
        {
            if (!(valbedex.GetVar(SaveName) is Dictionary<int, double>)) return "No device states saved as " + SaveName + "; ";
            valbedex.DeleteVar(SaveName);
            return "";
        }

        #endregion
    }
}
