// Stands in for HomeSeerAPI.dll (the maker's legacy application API): members the dups helper's 004 files call.
namespace HomeSeerAPI
{
    /// <summary>VB callers (Energy.vb, EnergyDatabase) name its records unqualified, as members of a standard module.</summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static partial class EnergyAPIModule
    {
    }
}

namespace HomeSeerAPI.PlugExtraData
{
    /// <summary>Extra data stored by devices saved with object version 101 (AlvoTraBaseOld.DBStoreToDeviceV2 reads its named and unnamed items).</summary>
    [System.Serializable]
    public class clsPlugExtraDataV2 : clsPlugExtraData
    {
    }
}
