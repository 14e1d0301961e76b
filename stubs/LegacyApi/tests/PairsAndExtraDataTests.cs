// Tests of the legacy API stand-in's data types that device status and the config store rest on.
using HomeSeerAPI;
using HomeSeerAPI.PlugExtraData;
using HomeSeerAPI.VSVGPairs;
using Newtonsoft.Json;
using Xunit;

public class PairsAndExtraDataTests
{
    [Fact]
    public void RangePairMatchesItsEndsAndFormatsTheStatus()
    {
        var p = new VSPair(ePairStatusControl.Status)
        {
            PairType = VSVGPairType.Range, RangeStart = 1, RangeEnd = 99,
            RangeStatusPrefix = "Dim ", RangeStatusSuffix = "% @S@", RangeStatusDecimals = 1, HasScale = true
        };
        Assert.True(p.IsValueInPair(1));
        Assert.True(p.IsValueInPair(99));
        Assert.False(p.IsValueInPair(99.5));
        Assert.Equal(1, p.Value);
        Assert.Equal("Dim " + 40.0.ToString("F1") + "% lux", p.GetPairString(40, "lux", null));
    }

    [Fact]
    public void SinglePairGivesItsTextWithAdditionalData()
    {
        var p = new VSPair(ePairStatusControl.Both) { Value = 100, Status = "On at @%1@", HasAdditionalData = true };
        Assert.True(p.IsValueInPair(100));
        Assert.False(p.IsValueInPair(99));
        Assert.Equal("On at door", p.GetPairString(100, "", new[] { "x", "door" }));
    }

    [Fact]
    public void RangeStatusMapsBackToTheControlValue()
    {
        var p = new VSPair(ePairStatusControl.Control) { PairType = VSVGPairType.Range, RangeStart = 0, RangeEnd = 1000, RangeStatusDivisor = 10, ValueOffset = -5 };
        Assert.Equal(45, p.RangeStatusValue(500));
        Assert.Equal(500, p.ReverseRangeStatusToControl(p.RangeStatusValue(500)));
    }

    [Fact]
    public void GraphicPairGivesItsGraphicOnlyInside()
    {
        var g = new VGPair { PairType = VSVGPairType.Range, RangeStart = 6, RangeEnd = 15.99999999, Graphic = "dim-10.gif" };
        Assert.Equal("dim-10.gif", g.GetGraphic(15.5));
        Assert.Equal("", g.GetGraphic(16));
        Assert.Equal(6, g.Value);
    }

    [Fact]
    public void ExtraDataKeepsNamedAndUnnamedValuesThroughTheJsonStore()
    {
        var ed = new clsPlugExtraData();
        Assert.True(ed.AddNamed("countername", "Visitors"));
        Assert.False(ed.AddNamed("CounterName", "again"));
        ed.AddUnNamed("first");
        ed.AddUnNamed(2L);

        var settings = new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto };
        var back = JsonConvert.DeserializeObject<clsPlugExtraData>(JsonConvert.SerializeObject(ed, settings), settings);

        Assert.Equal("Visitors", back.GetNamed("COUNTERNAME"));
        Assert.Null(back.GetNamed("timername"));
        Assert.Equal(new object[] { "first", 2L }, back.GetAllUnNamed());
        Assert.True(back.RemoveUnNamed(0));
        Assert.Equal("2", back.GetUnNamed(0).ToString());
    }
}
