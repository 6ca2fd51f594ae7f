/*
 * Ignores its parameter, speaks and logs a fixed phrase, then shows a message box, which holds
 * Main until the user closes it.
 */
using HomeSeerAPI;
using System.Windows.Forms;

public class csSpeakAndLogNoParms
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;

    public void Main(object parm)
    {
        hs.Speak("Sample Script", false);
        hs.WriteLog("SampleScript", "Sample Script");
        MessageBox.Show("Simple Sample Script:  SpeakAndLogNoParms", "tenScripting");
    }
}
