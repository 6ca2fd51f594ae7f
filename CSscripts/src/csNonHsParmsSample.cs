using HomeSeerAPI;

public class csNonHsParmsSample
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;

    /// <summary> 
    /// The Main method is the default entry point for event script execution
    /// </summary> 
    /// <param name="parm"> First parameter specified on the Trigger Select Box (parm1)</param> 
    public void Main(object parm)
    {
        // Expects the caller to pass a string array; anything else, or an empty array, logs the fallback message.
        string[] parameters = parm as string[];
        if (parameters != null && parameters.Length > 0)
        {
            for (int i = 0; i < parameters.Length; i++)
            {
                // Each entry is logged with its index, so entries "a","b" give "Parameter0=a" and
                // "Parameter1=b".
                hs.WriteLog("SampleScript", "Parameter" + i.ToString() + "=" + parameters[i].ToString());
            }
        }
        else
        {
            hs.WriteLog("SampleScript", "No Parameters Specified");
        }

    }
}
