/*
 * Main casts its parameter to a string, splits it on commas, creates an HttpClient and returns 0;
 * a non-string argument throws at the cast.
 */
using System;
using System.Net.Http;
using HomeSeerAPI;
using System.Net.Http.Headers;

public class thisisatest
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;

    public object Main(object parm)
    {
        string[] cmdParms = ((String)parm).Split(',');
        HttpClient http = new HttpClient();
        return 0;
    }
}
