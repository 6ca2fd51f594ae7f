/*
 * Main ignores its parameter and passes hs and 174 to ten.ToggleDeviceOnOff; the nested enum gives
 * its four members the values 100 to 400.
 */
using HomeSeerAPI;
using tenGlobalMethods;

public class testit
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;

    public enum Test_Enumerations
    {
        Test_Enum_01 = 100,
        Test_Enum_02 = 200,
        Test_Enum_03 = 300,
        Test_Enum_04 = 400
    }

    public void Main(object parm)
    {
        string response = ten.ToggleDeviceOnOff(hs, 174);

    }
}
