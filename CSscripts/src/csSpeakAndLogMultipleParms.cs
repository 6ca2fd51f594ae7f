/*
 * Converts the script parameter to text and splits it on '|'; the first field is spoken and the
 * second is written to the log.
 */
using HomeSeerAPI;
using System;

public class csSpeakAndLogMultipleParms
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;

    public void Main(Object parm)
    {
        String parms = System.Convert.ToString(parm);
        string[] plist = parms.Split('|');
        hs.Speak(plist[0], false);
        hs.WriteLog("SampleScript", plist[1]);
    }
}
