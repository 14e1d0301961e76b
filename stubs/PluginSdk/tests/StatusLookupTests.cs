using System;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using Xunit;

namespace HomeSeer.PluginSdk.Tests
{
    public class StatusLookupTests
    {
        [Fact]
        public void GraphicsAnswerLabelsForSingleValuesAndRanges()
        {
            var graphics = new StatusGraphicCollection();
            graphics.Add(new StatusGraphic("off.png", 0, "Off"));
            graphics.Add(new StatusGraphic("dim.png", new ValueRange(1, 99) { Suffix = " %", DecimalPlaces = 1 }));
            graphics.Add(new StatusGraphic("on.png", 100, "On at @%0@") { HasAdditionalData = true });

            Assert.Equal("Off", graphics[0].GetLabelForValue(0));
            Assert.Equal("42.5 %", graphics[42.5].GetLabelForValue(42.5));
            Assert.Equal("On at door", graphics[100].GetLabelForValue(100, new[] { "door" }));
            Assert.False(graphics.ContainsValue(99.5));
            Assert.Throws<ArgumentOutOfRangeException>(() => graphics[0].GetLabelForValue(1));
            Assert.True(graphics[0].TryGetLabelForValue(out var label, 0) && label == "Off");
            Assert.False(graphics[0].TryGetLabelForValue(out _, 3));
            Assert.Equal(new[] { "dim.png", "on.png" }, graphics.GetGraphicsForRange(50, 150).ConvertAll(g => g.Graphic));
        }

        [Fact]
        public void ControlsAreFoundByValueLabelUseAndRange()
        {
            var feature = new HsFeature(5);
            var controls = new StatusControlCollection();
            controls.Add(new StatusControl(EControlType.Button) { Label = "Off", TargetValue = 0, ControlUse = EControlUse.Off });
            controls.Add(new StatusControl(EControlType.ValueRangeSlider)
            {
                TargetRange = new ValueRange(1, 99) { Prefix = "Dim ", Suffix = "%" },
                ControlUse = EControlUse.Dim,
            });
            feature.StatusControls = controls;
            feature.Value = 30;

            Assert.True(controls[30].IsRange);
            Assert.Equal("Dim 30%", feature.DisplayedStatus);
            Assert.Equal("Off", controls.GetControlForLabel("off").Label);
            Assert.True(feature.HasControlForUse(EControlUse.Dim));
            Assert.False(feature.HasControlForUse(EControlUse.On));
            Assert.Equal(EControlUse.Off, Assert.Single(controls.GetControlsForRange(-5, 0.5)).ControlUse);
            Assert.Equal(2, controls.GetControlsForRange(0, 1).Count);
            Assert.Null(controls.GetControlForValue(100));
        }
    }
}
