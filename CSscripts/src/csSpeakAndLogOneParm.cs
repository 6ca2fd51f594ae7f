/*
 * Converts the parameter to text and sends that same text to speech, to the host log and to the
 * console.
 */
using HomeSeerAPI;
using System;

public class csSpeakAndLogOneParm
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;

    public void Main(Object parm)
    {
        String msg = System.Convert.ToString(parm);
        hs.Speak(msg, false);
        hs.WriteLog("SampleScript", msg);
        Console.WriteLine("parm:" + msg);
    }
}
