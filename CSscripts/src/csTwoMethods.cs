/*
 * Two public entry points ignore their parameter and toggle a fixed, named device through the
 * shared private helper. The helper finds the device by name and reads the label of its off-use
 * control. It compares that label with the device's current status text, ignoring case and
 * surrounding spaces. A match means the device already shows its off label, so the on-use control
 * is run instead; otherwise the off control is run. Control failures are only logged.
 */
using HomeSeerAPI;
using System;

public class csTwoMethods
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;
    
    public void ToggleFrontPorch(object parm)
    {
        string devname = "Outside Front Porch";
        ToggleDevice(devname);

    } 
    public void ToggleBackPorch(object parm)
    {
        string devname = "Outside Side Porch";
        ToggleDevice(devname);
    }

    private void ToggleDevice(string Parms)
    {
        string devname = Parms;
        // Both public callers pass fixed non-empty names, so this guard only matters for new
        // callers.
        if (devname.Length < 1)
        {
            hs.WriteLog("ToggleDevice", "Specify Full Device Name as Script Parameter");
            return;
        }
        CAPI.CAPIControl capic = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(devname), HomeSeerAPI.ePairControlUse._Off);
        if (capic == null)
        {
            hs.WriteLog("ToggleDevice", "ControlUse not defined for device: " + devname);
            return;
        }
        string checkstate = capic.Label;
        string curstate = hs.CAPIGetStatus(hs.GetDeviceRefByName(devname)).Status;

        // For example, status "Off " and label "off" both become "OFF", so they match and the on
        // control is sent.
        if (checkstate.ToUpper().Trim() == curstate.ToUpper().Trim())
        {
            capic = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(devname), HomeSeerAPI.ePairControlUse._On);
            var ccResponse = hs.CAPIControlHandler(capic);
            if (ccResponse != CAPI.CAPIControlResponse.All_Success)
            {
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " + ccResponse.ToString());
            }
        }
        else
        {
            var ccResponse = hs.CAPIControlHandler(capic);
            if (ccResponse != CAPI.CAPIControlResponse.All_Success)
            {
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " + ccResponse.ToString());
            }
        }
    }
}
