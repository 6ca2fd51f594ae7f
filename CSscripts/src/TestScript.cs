/*
 * Main ignores its parameter, passes valbedex and 1045 to ten.GetFullnameByRef, and writes the
 * first two strings it returns to the log under "test".
 */
using HomeSeerAPI;
using tenGlobalMethods;

public class TestScript
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;

    public void Main(object parm)
    {
        string[] ActStat = ten.GetFullnameByRef(valbedex, 1045);
        string Act = ActStat[0];
        string Stat = ActStat[1];
        hs.WriteLog("test", Act);
        hs.WriteLog("test", Stat);
    }
}
