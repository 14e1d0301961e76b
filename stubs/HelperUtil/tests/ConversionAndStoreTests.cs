// Tests of the helper-library stand-in: the legacy/modern conversions the host's API calls rest on, and the dashboard store.
using System.Collections.Generic;
using System.IO;
using HomeSeerAPI;
using HomeSeerAPI.VSVGPairs;
using HomeSeerUtil;
using HomeSeerUtil.Devices.Util;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using Xunit;
using Legacy = HomeSeerAPI.EnergyAPIModule;

public class ConversionAndStoreTests
{
    [Fact]
    public void RangeControlBecomesAControlPairThatMatchesTheRange()
    {
        var c = new StatusControl(EControlType.ValueRangeSlider) { IsRange = true, TargetRange = new ValueRange(1, 99) { Suffix = "%" }, ControlUse = EControlUse.Dim };
        VSPair p = c.ToLegacyVsPair();
        Assert.Equal(ePairStatusControl.Control, p.ControlStatus);
        Assert.Equal(ePairControlUse._Dim, p.ControlUse);
        Assert.Equal(Enums.CAPIControlType.ValuesRangeSlider, p.Render);
        Assert.True(p.IsValueInPair(99));
        Assert.False(p.IsValueInPair(100));

        VGPair g = new StatusGraphic("/images/on.gif", 100).ToLegacyVgPair();
        Assert.Equal("/images/on.gif", g.GetGraphic(100));
    }

    [Fact]
    public void DeviceTypeNumbersAndTriggerInfoCarryOver()
    {
        var t = new DeviceTypeInfo_m.DeviceTypeInfo { Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Z_Wave, Device_Type = 8, Device_SubType = 2 }.ToModernType();
        Assert.Equal(512, (int)t.ApiType);
        Assert.Equal(8, t.Type);
        Assert.Equal(2, t.SubType);

        var legacy = new IPlugInAPI.strTrigActInfo { evRef = 5, UID = 7, TANumber = 2, SubTANumber = 1, DataIn = new byte[] { 9 } };
        var back = legacy.ToModernType().ToLegacyType();
        Assert.Equal(legacy.evRef, back.evRef);
        Assert.Equal(legacy.SubTANumber, back.SubTANumber);
        Assert.Equal(legacy.DataIn, back.DataIn);
    }

    [Fact]
    public void EnergyGraphSettingsSurviveTheModernForm()
    {
        var g = new Legacy.EnergyGraphData { ID = 3, Name = "Day", dvRefs = "12,13", Interval = Legacy.eGraphInterval.Hourly, Type = Legacy.eGraphType.Line, YAxis = 1, Width = 640, IsVisible = true };
        var back = g.ToModernType().ToLegacyType();
        Assert.Equal(Legacy.eGraphInterval.Hourly, back.Interval);
        Assert.Equal(Legacy.eGraphType.Line, back.Type);
        Assert.Equal(640, back.Width);
        Assert.True(back.IsVisible);
        Assert.Equal("12,13", back.dvRefs);

        var e = new Legacy.EnergyData(Legacy.enumEnergyDirection.Consumed) { dvRef = 4, Amount = 1.5 };
        Assert.Equal(Legacy.enumEnergyDirection.Consumed, e.ToModernType().ToLegacyType().Direction);
    }

    [Fact]
    public void DashboardCardsAreStoredAndReordered()
    {
        string dir = Path.Combine(Path.GetTempPath(), "dash" + System.Guid.NewGuid().ToString("N"));
        var ud = new HomeSeerUtil.DashboardManager.DashboardManager(dir).GetUserDashboards(1);
        Assert.Equal("", ud.NewDashboard("Home"));
        Assert.NotEqual("", ud.NewDashboard("home"));
        string a = ud.AddDeviceToDashboard("10", "Home", new[] { 11, 12 });
        string b = ud.AddThermostatToDashboard("20", "Home", new int[0]);
        Assert.Equal("", ud.AddDeviceToDashboard("30", "Nowhere", null));

        HomeSeerMobile.Model.Dashboards.Widgets.Widget moved = null;
        Assert.True(ud.WidgetOrderUp(b, ref moved));
        Assert.False(ud.WidgetOrderUp(b, ref moved));

        var again = new HomeSeerUtil.DashboardManager.DashboardManager(dir).GetUserDashboards(1);
        var cards = again.WidgetsForDashboard(again.GetDashboardByName("Home").Id);
        Assert.Equal(new[] { b, a }, new[] { cards[0].Id, cards[1].Id });
        Assert.IsType<HomeSeerMobile.Model.Dashboards.Widgets.ThermostatWidget>(cards[0]);
        Assert.Equal(2, ((HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget)cards[1]).AllFeatures.Count);
        Directory.Delete(dir, true);
    }

    [Fact]
    public void FeatureListsCompareAsSets()
    {
        Assert.True(HomeSeerUtil.Util.Comparisons.IsEqual(new[] { 1, 2, 3 }, new List<int> { 3, 1, 2 }));
        Assert.False(HomeSeerUtil.Util.Comparisons.IsEqual(new[] { 1, 2, 2 }, new List<int> { 1, 2, 3 }));
    }
}
