using HomeSeerAPI;
using System;

public class csToggleDeviceSample
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;
    
    /// <summary> 
    /// The Main method is the default entry point for event script execution
    /// </summary> 
    /// <param name="parm"> First parameter specified on the Trigger Select Box (parm1)</param> 
    public void Main(Object parm)
    {
        //  Caller is presumed to be an On/Off type of device with "Toggle" configured in the Trigger Actions section for "on" command.
        //  In such a device pair, the trigger "on" and "off" buttons have the same Control Value, but the textual label for the "on" button is "Toggle".
        //  This method will send the opposite On or Off command.
        string devname = System.Convert.ToString(parm);

        // The Off control is fetched first because its label is what gets compared against the
        // current status text to decide which command to send.
        CAPI.CAPIControl capic = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(devname), HomeSeerAPI.ePairControlUse._Off);
        // A device without an Off control cannot be toggled, so the script logs and stops.
        if (capic == null)
        {
            hs.WriteLog("ToggleDevice", "ControlUse not define for device: " + devname);
            return;
        }
        // Comparison is case-insensitive and ignores surrounding spaces, so "off" and " OFF " both
        // match an Off label.
        string checkstate = capic.Label;
        string curstate = hs.CAPIGetStatus(hs.GetDeviceRefByName(devname)).Status;

        // Status matching the Off label means the device is off, so the On control is sent; any
        // other status sends Off.
        if (checkstate.ToUpper().Trim() == curstate.ToUpper().Trim())
        {
            // The On control is not null-checked; only the Off lookup is guarded above.
            capic = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(devname), HomeSeerAPI.ePairControlUse._On);
            var ccResponse = hs.CAPIControlHandler(capic);
            if (ccResponse != CAPI.CAPIControlResponse.All_Success)
            {
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " + System.Convert.ToString(ccResponse));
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
