// Stands in for HomeSeerAPI.dll (the maker's legacy application API): an enum the bootA helper's 004 files name.
namespace HomeSeerAPI.Enums
{
    /// <summary>What started a script run; passed as TriggerRunScript's line/context number (Web_UI_BootstrapDefault.8 "run_script_command").</summary>
    public enum eTriggerType
    {
        OtherTrigger = 0
    }
}
