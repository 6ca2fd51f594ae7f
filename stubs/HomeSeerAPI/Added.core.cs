// Stands in for HomeSeerAPI.dll (the maker's legacy application API): members the core helper's 004 files call.
namespace HomeSeerAPI.PlugExtraData
{
    public partial class clsPlugExtraData
    {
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
    }
}

namespace HomeSeerAPI.Enums
{
    /// <summary>What changed on a script device; passed to its script as the second parameter (Exec.vb).</summary>
    [System.Serializable]
    public enum DeviceScriptChange { DevValue = 1, DevString = 2, Both = 3 }
}
