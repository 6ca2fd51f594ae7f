using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Serialization;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeerAPI;
using HomeSeerAPI.CAPI;
using HomeSeerAPI.Enums;
using HomeSeerAPI.VSVGPairs;
using Newtonsoft.Json;
using ObbeRio.Model.Dashboards;
using ObbeRio.Model.Dashboards.Widgets;
using ObbeRio.Model.Data.Local;
using Xunit;
using ZenmeTo;
using ZenmeTo.DashboardManager;
using ZenmeTo.Devices.Util;
using ZenmeTo.NotificationManager;
using ZenmeTo.Util;
using LegacyType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo;

// FileHelper.ApplicationPath and DashboardManager._user_dashboards are static: run one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>The application object the program hands to ZenmeTo: app path, ini settings and log, nothing else.</summary>
class Host : RealProxy
{
    public readonly string AppPath;
    public readonly Dictionary<string, string> Ini = new Dictionary<string, string>();
    public readonly List<string> Log = new List<string>();
    public Host() : base(typeof(IHSApplication))
    {
        AppPath = Path.Combine(Path.GetTempPath(), "zt" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(AppPath, "Data"));
    }
    public IHSApplication Hs => (IHSApplication)GetTransparentProxy();
    public override IMessage Invoke(IMessage msg)
    {
        var call = (IMethodCallMessage)msg;
        var a = call.Args;
        object ret = null;
        switch (call.MethodName)
        {
            case "GetAppPath": ret = AppPath; break;
            case "GetINISetting": ret = Ini.TryGetValue(a[1] + "", out var v) ? v : a[2]; break;
            case "SaveINISetting": Ini[a[1] + ""] = a[2] + ""; break;
            case "WriteLogDetail": Log.Add(a[0] + ": " + a[1]); break;
        }
        var rt = ((System.Reflection.MethodInfo)call.MethodBase).ReturnType;
        if (ret == null && rt.IsValueType && rt != typeof(void)) ret = Activator.CreateInstance(rt);
        return new ReturnMessage(ret, null, 0, call.LogicalCallContext, call);
    }
}

public class DashboardTests
{
    // The web UI's dashboard manager loads users, a dashboard and a device card are added, and a new start reads them back.
    [Fact]
    public void DashboardManager_SavesAndReloadsUserDashboards()
    {
        var host = new Host();
        host.Ini["gConfigFilename"] = "HomeData.json";
        Directory.CreateDirectory(Path.Combine(host.AppPath, "Data", "HomeData.json"));
        var mgr = new DashboardManager(host.Hs, new List<int> { 1 });
        var user = mgr.GetUserDashboards(1);
        Assert.Equal("", user.NewDashboard("Kitchen", 1));
        user.AddDeviceToDashboard("12", "Kitchen", new[] { 13, 14 });
        // Shared with user 2, who is gone at the next start.
        user.GetDashboardByName("Kitchen").SharedUsers.Add(2);
        user.SaveDashboards();

        var again = new DashboardManager(host.Hs, new List<int> { 1 });
        var kitchen = again.GetUserDashboard(1, "kitchen");
        Assert.Equal(1, kitchen.UserID);
        var card = (DeviceWidget)again.GetUserDashboards(1).WidgetsForDashboard(kitchen.Id).Single();
        Assert.Equal("12", card.DeviceRef);
        Assert.Equal("Internal\\card_device.html", card.CardFile);
        Assert.Equal(new[] { 13, 14 }, card.AllFeatures.Values.OrderBy(f => f.Order).Select(f => f.Ref));
        // The page's "copy card" keeps the card's features.
        Assert.Equal(new[] { "13", "14" }, new DeviceWidget(card, kitchen.Id).AllFeatures.Keys);
    }

    private static WidgetFile Load(string json) => JsonConvert.DeserializeObject<WidgetFile>(json);

    // Widgets of a legacy file whose dashboard is gone (or never set) move, with their own type, to a new "Recovered" dashboard.
    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void WidgetFile_RecoversOrphanWidgets(bool withDashboard)
    {
        var home = new Dashboard("Home") { Index = 0 };
        var kept = new DeviceWidget(new DeviceWidget("5"), home.Id);
        var file = new WidgetFile(new List<Widget> { kept, new ThermostatWidget("7"), new DeviceWidget(new DeviceWidget("8"), "gone") },
            withDashboard ? new List<Dashboard> { home } : new List<Dashboard>());
        file = Load(JsonConvert.SerializeObject(file));

        var widgets = file.GetWidgets();
        var recovered = file.Dashboards.Single(d => d.Name == "Recovered");
        Assert.Equal(withDashboard ? new[] { "Home", "Recovered" } : new[] { "My Home", "Recovered" }, file.Dashboards.Select(d => d.Name));
        Assert.Equal(withDashboard ? 2 : 3, widgets.Count(w => w.DashboardId == recovered.Id));
        Assert.IsType<ThermostatWidget>(widgets.Single(w => ((DeviceWidget)w).DeviceRef == "7"));
        Assert.Equal(withDashboard ? home.Id : recovered.Id, widgets.Single(w => ((DeviceWidget)w).DeviceRef == "5").DashboardId);
    }

    [Fact]
    public void WidgetFile_NoOrphans_LeavesDashboards()
    {
        var home = new Dashboard("Home") { Index = 0 };
        var file = Load(JsonConvert.SerializeObject(new WidgetFile(new List<Widget> { new EventWidget(3, "Night") { DashboardId = home.Id } }, new List<Dashboard> { home })));
        Assert.Single(file.GetWidgets());
        Assert.Single(file.Dashboards);
    }

    // Indexed dashboards keep their stored order; unindexed ones follow, by name, and are given the next indexes.
    [Fact]
    public void WidgetFile_DashboardOrder()
    {
        var d = new List<Dashboard> { new Dashboard("Zeta") { Index = 1 }, new Dashboard("B"), new Dashboard("Alpha") { Index = 0 }, new Dashboard("A") };
        var sorted = new WidgetFile(new List<Widget>(), d).GetDashboards();
        Assert.Equal(new[] { "Zeta", "Alpha", "A", "B" }, sorted.Select(x => x.Name));
        Assert.Equal(new[] { 1, 0, 2, 3 }, sorted.Select(x => x.Index));
        Assert.All(sorted, x => Assert.Equal(200, x.NumRows));
    }

    [Fact]
    public void UserDashboards_AddReorderDeleteAndReload()
    {
        var host = new Host();
        FileHelper.ApplicationPath = host.AppPath;
        DashboardManager._user_dashboards.Clear();
        var ud = new UserDashboards(host.Hs, 4);
        Assert.StartsWith("Error", ud.NewDashboard(new string('x', 33), 4));
        Assert.Equal("", ud.NewDashboard("Den", 4));
        Assert.Equal("", ud.NewDashboard("Hall", 4));
        var den = ud.GetDashboardByName("DEN").Id;
        var ids = new[] { "1", "2", "3" }.Select(r => ud.AddDeviceToDashboard(r, "Den", new int[0])).ToList();
        ud.AddCameraToDashboard("mac", "Hall");

        Widget swapped = null;
        Assert.False(ud.WidgetOrderDown(ids[0], ref swapped));
        Assert.False(ud.WidgetOrderUp(ids[2], ref swapped));
        Assert.True(ud.WidgetOrderUp(ids[0], ref swapped));
        Assert.Equal(ids[1], swapped.Id);
        ud.DeleteWidget(ids[1]);

        var back = new UserDashboards(host.Hs, 4);
        Assert.Equal(new[] { ids[0], ids[2] }, back.WidgetsForDashboard(den).Select(w => w.Id));
        Assert.Equal(new[] { 1, 2 }, back.WidgetsForDashboard(den).Select(w => w.Order));
        Assert.IsType<CameraWidget>(back.Widgets().Single(w => w.DashboardId != den));

        back.DeleteDashboard(den);
        var last = new UserDashboards(host.Hs, 4);
        Assert.Equal(new[] { "Hall" }, last.Dashboards().Select(x => x.Name));
        Assert.Single(last.Widgets());
    }

    [Fact]
    public void FileHelper_ReadErrors()
    {
        FileHelper.ApplicationPath = new Host().AppPath;
        Assert.Throws<NoWidgetsFoundException>(() => FileHelper.GetWidgetsFile(9));
        File.WriteAllText(Path.Combine(FileHelper.ApplicationPath, "9widgets.json"), "{ not json");
        Assert.Throws<FileReadException>(() => FileHelper.GetWidgetsFile(9));
    }
}

public class NotificationTests
{
    [Fact]
    public void Notifications_AddDedupReadAndStore()
    {
        var host = new Host();
        host.Ini["MessageExpireDays"] = "0";
        var nm = new NotificationManager(host.Hs);
        int raised = 0;
        nm.NewNotification += (s, e) => raised++;
        nm.AddNotification(NotificationCategory.Alert, "Disk", "Disk full");
        nm.AddNotification(NotificationCategory.Alert, "Disk", "Disk full");
        nm.AddNotification(NotificationCategory.Promotion, "Sale", "Half price");
        nm.AddNotification(NotificationCategory.Alert, "Disk", "Disk full", allow_duplicate: true);
        Assert.Equal(3, raised);
        Assert.Equal(3, nm.NumUnread(false, false));
        Assert.Equal(2, nm.NumUnread(true, false));

        nm.MarkRead(nm.GetAll().First(n => n.Category == NotificationCategory.Promotion).ID);
        Assert.True(File.Exists(Path.Combine(host.AppPath, "Data", "notifications.json")));
        var loaded = new NotificationManager(host.Hs);
        Assert.Equal(3, loaded.GetAll().Count);
        Assert.Equal(new[] { "Disk full", "Disk full" }, loaded.GetUnread().Select(n => n.Message));

        loaded.DeleteMarked();
        Assert.Equal(2, new NotificationManager(host.Hs).GetAll().Count);
        Assert.DoesNotContain(host.Log, l => l.StartsWith("Error"));
    }
}

public class ConversionTests
{
    // A legacy device's pairs become SDK controls and back: a control-only pair is no status target, Not_Specified renders as Values.
    [Fact]
    public void VsPairs_ToStatusControls_AndBack()
    {
        var off = new VSPair(ePairStatusControl.Both) { Value = 0, Status = "Off", Render = CAPIControlType.Button, ControlUse = ePairControlUse._Off };
        var dim = new VSPair(ePairStatusControl.Both) { PairType = VSVGPairType.Range, RangeStart = 0, RangeEnd = 99, RangeStatusPrefix = "Dim ", RangeStatusSuffix = "%", Render = CAPIControlType.ValuesRangeSlider };
        var cmd = new VSPair(ePairStatusControl.Control) { Value = 255, Status = "Last", Render = CAPIControlType.Not_Specified };
        var controls = new[] { dim, off, cmd }.Select(p => p.ToStatusControl()).ToArray();
        Assert.True(controls[2].IsInvalidStatusTarget);
        Assert.Equal((int)CAPIControlType.Values, (int)controls[2].ControlType);

        var back = controls[0].ToLegacyVsPair();
        Assert.Equal(ePairStatusControl.Both, back.ControlStatus);
        Assert.Equal(VSVGPairType.Range, back.PairType);
        Assert.Equal(99, back.RangeEnd);
        Assert.Equal("Dim 40%", back.GetPairString(40, "", null));
        Assert.Equal(ePairStatusControl.Control, controls[2].ToLegacyVsPair().ControlStatus);
        Assert.Equal(ePairControlUse._Off, controls[1].ToLegacyVsPair().ControlUse);
    }

    // A legacy pairs blob decodes back to its pairs; a blob of another type is refused, not built.
    [Fact]
    public void LegacyPairsBlob_DecodesPairDataOnly()
    {
        var pairs = new System.Collections.Hashtable { ["5"] = new VGPair { Value = 5, Graphic = "on.png" } };
        var back = DataEncoding.FromBase64String<System.Collections.Hashtable>(pairs.ToBase64String());
        Assert.Equal("on.png", ((VGPair)back["5"]).Graphic);
        Assert.Throws<SerializationException>(() => DataEncoding.FromBase64String<System.Collections.Hashtable>(new List<string> { "5" }.ToBase64String()));
    }

    [Fact]
    public void StatusOnlyPair_ToStatusGraphic_OthersRefused()
    {
        var status = new VGPair { PairType = VSVGPairType.Range, RangeStart = 10, RangeEnd = 20, Label = "Warm", Graphic = "warm.png" }.ToStatusOnlyVsPair();
        var sg = status.ToStatusGraphic();
        Assert.True(sg.IsRange);
        Assert.Equal("Warm", sg.Label);
        Assert.Throws<ArgumentException>(() => new VSPair(ePairStatusControl.Both).ToStatusGraphic());
    }

    [Fact]
    public void PlugExtraData_ToModern_TextAndJson()
    {
        var ped = new HomeSeerAPI.PlugExtraData.clsPlugExtraData();
        ped.AddNamed("n", 5);
        ped.AddNamed("o", new List<int> { 1, 2 });
        ped.AddUnNamed("u");
        var modern = ped.ToModernType();
        Assert.Equal("5", modern["n"]);
        Assert.Equal("[1,2]", modern["o"]);
        Assert.Equal(new[] { "u" }, modern.UnNamed);
        Assert.Equal("[1,2]", modern.ToLegacyType().GetNamed("o"));
    }

    [Theory]
    [InlineData(LegacyType.eDeviceAPI.U10, 2, 0, EApiType.Plug_In, (int)HomeSeer.PluginSdk.Devices.Identification.EPluginApiType.GeneralIO, (int)HomeSeer.PluginSdk.Devices.Identification.EGeneralIOType.InputBoolean)]
    [InlineData(LegacyType.eDeviceAPI.X10, 9, 3, EApiType.Plug_In, (int)HomeSeer.PluginSdk.Devices.Identification.EPluginApiType.X10, 3)]
    [InlineData(LegacyType.eDeviceAPI.Visonic, 6, 13, EApiType.Plug_In, (int)HomeSeer.PluginSdk.Devices.Identification.EPluginApiType.Visonic, (int)HomeSeer.PluginSdk.Devices.Identification.EVisonicTemperatureType.PanelCurrent)]
    [InlineData(LegacyType.eDeviceAPI.Plug_In, 9, 3, EApiType.Plug_In, 9, 3)]
    public void DeviceType_LegacyToModern(LegacyType.eDeviceAPI api, int type, int sub, EApiType mApi, int mType, int mSub)
    {
        var t = new LegacyType { Device_API = api, Device_Type = type, Device_SubType = sub }.ToModernType();
        Assert.Equal(mApi, t.ApiType);
        Assert.Equal(mType, t.Type);
        Assert.Equal(mSub, t.SubType);
    }
}
