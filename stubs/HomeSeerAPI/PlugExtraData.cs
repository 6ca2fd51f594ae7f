// Stands in for HomeSeerAPI.PlugExtraData of the maker's legacy application API (HomeSeerAPI.dll): a plug-in's extra data on a device.
using System;
using System.Collections.Generic;

namespace HomeSeerAPI.PlugExtraData
{
    /// <summary>Named items (key -> object, keys unique, case-sensitive) and unnamed items (a list) a plug-in keeps on a device.</summary>
    [Serializable]
    public partial class clsPlugExtraData
    {
        private readonly Dictionary<string, object> mNamed = new Dictionary<string, object>();
        private readonly List<object> mUnNamed = new List<object>();

        /// <summary>Adds a named item; False when the key is empty or already there.</summary>
        public bool AddNamed(string key, object obj)
        {
            if (string.IsNullOrEmpty(key) || mNamed.ContainsKey(key)) return false;
            mNamed.Add(key, obj);
            return true;
        }

        /// <summary>The named item, or Nothing when the key is not there.</summary>
        public object GetNamed(string key)
        {
            if (key == null) return null;
            return mNamed.TryGetValue(key, out object o) ? o : null;
        }

        public bool RemoveNamed(string key)
        {
            return key != null && mNamed.Remove(key);
        }

        /// <summary>The keys of the named items, or Nothing when there are none.</summary>
        public string[] GetNamedKeys()
        {
            if (mNamed.Count == 0) return null;
            string[] keys = new string[mNamed.Count];
            mNamed.Keys.CopyTo(keys, 0);
            return keys;
        }

        public int NamedCount() => mNamed.Count;

        public void ClearAllNamed() => mNamed.Clear();

        public int UnNamedCount() => mUnNamed.Count;

        public void ClearAllUnNamed() => mUnNamed.Clear();

        /// <summary>Clears the named items only when Confirm is True (AlvoTraBaseOld.DBStoreToDeviceV2).</summary>
        public void ClearAllNamed(bool Confirm)
        {
            if (Confirm) ClearAllNamed();
        }

        /// <summary>Clears the unnamed items only when Confirm is True.</summary>
        public void ClearAllUnNamed(bool Confirm)
        {
            if (Confirm) ClearAllUnNamed();
        }

        public bool AddUnNamed(object obj)
        {
            mUnNamed.Add(obj);
            return true;
        }

        /// <summary>The unnamed items in the order added, or Nothing when there are none.</summary>
        public object[] GetAllUnNamed()
        {
            return mUnNamed.Count == 0 ? null : mUnNamed.ToArray();
        }
    }

    /// <summary>Extra data stored by devices saved with object version 101 (AlvoTraBaseOld.DBStoreToDeviceV2 reads its named and unnamed items).</summary>
    [Serializable]
    public class clsPlugExtraDataV2 : clsPlugExtraData
    {
    }
}
