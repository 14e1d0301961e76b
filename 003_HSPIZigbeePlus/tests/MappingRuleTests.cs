/*
 * Checks, one expose at a time, how a feature mapping turns bridge values into a server feature
 * value and turns a control event back into the value sent to the bridge. Most tests build a
 * mapping through Map, which gives it a fresh server device on the fixture's host and expects
 * exactly one feature from it. Values are then fed in with UpdateFeatureValues and commands read
 * back with GetCommand. The colour test uses a whole DeviceMapping instead, because the picker
 * combines several exposes into one command. Tests that change the shared controller's settings or
 * mapping table restore them in finally blocks.
 */
using System.Collections.Generic;
using System.Linq;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HSPI_ZigbeePlus.DeviceMappings;
using HSPI_ZigbeePlus.Util;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;
using Zigbee2MqttNet.Models.Devices;
using Zigbee2MqttNet.Models.Devices.Exposes;

namespace HSPI_ZigbeePlus.Tests
{
    /// <summary>
    /// The rules that turn bridge values into feature values and controls into bridge values.
    /// </summary>
    [Collection("plugin")]
    public class MappingRuleTests
    {
        /// <summary>
        /// Shared by every class in the "plugin" collection, so its controller and host outlive
        /// each test and changes made here are seen by later tests.
        /// </summary>
        private readonly PluginFixture _fx;

        public MappingRuleTests(PluginFixture fx)
        {
            _fx = fx;
        }

        /// <summary>
        /// Every call creates a new device named "rules", so features from earlier calls never
        /// collide; Single throws unless the expose produced exactly one feature, which the
        /// composite test relies on.
        /// </summary>
        private (FeatureMappingBase Mapping, HsFeature Feature) Map(ExposeGeneric expose, ExposeSpecific parent = null)
        {
            int devRef = _fx.Controller.HS.CreateDevice(DeviceFactory.CreateDevice("ZigbeePlus").WithName("rules").PrepareForHs());
            var mapping = FeatureMappingBase.Create(null, "0xrules", expose, parent);
            mapping.CreateUpdateHsFeatures(_fx.Host.Device(devRef), true);
            return (mapping, _fx.Host.Device(devRef).Features.Single());
        }

        /// <summary>
        /// Wraps a numeric control value for the given feature in a control event.
        /// </summary>
        private static ControlEvent Control(HsFeature f, double value) => new ControlEvent(f.Ref) { ControlValue = value };

        [Fact]
        public void Binary_MatchesOnOffValuesOfTheirOwnTypeAndSendsToggle()
        {
            var (state, f) = Map(new ExposeBinary { Name = "state", Property = "state", Access = 7, ValueOn = "ON", ValueOff = "OFF", ValueToggle = "TOGGLE" });
            state.UpdateFeatureValues("ON");
            Assert.Equal(1, f.Value);
            // false is not one of the string values ON or OFF, so the value is expected to stay at
            // 1 rather than turn off.
            state.UpdateFeatureValues(false);
            Assert.Equal(1, f.Value);
            Assert.Equal("OFF", state.GetCommand(Control(f, 0)));
            // The test expects control value -1000 to give the toggle value, and a value with no
            // matching control, such as 5, to give no command.
            Assert.Equal("TOGGLE", state.GetCommand(Control(f, -1000)));
            Assert.Null(state.GetCommand(Control(f, 5)));

            // Read-only: no buttons; boolean values.
            var (contact, c) = Map(new ExposeBinary { Name = "contact", Property = "contact", Access = 1, ValueOn = false, ValueOff = true });
            // With Access 1 the host is expected to hold an empty control list for the feature.
            Assert.Empty(_fx.Host.Controls[c.Ref]);
            // Here the on value is the boolean false, so false maps to 1.
            contact.UpdateFeatureValues(false);
            Assert.Equal(1, c.Value);
        }

        [Fact]
        public void Enum_ValueIsTheIndexOfTheListedValue()
        {
            var (mode, f) = Map(new ExposeEnum { Name = "system_mode", Property = "system_mode", Access = 7, Values = new List<string> { "off", "heat", "cool" } },
                new ExposeSpecific { Type = EExposeType.Climate });
            // "cool" is at index 2 of off, heat, cool.
            mode.UpdateFeatureValues("cool");
            Assert.Equal(2, f.Value);
            // "dry" is not listed, so the value is left at 2.
            mode.UpdateFeatureValues("dry");
            Assert.Equal(2, f.Value);
            Assert.Equal("heat", mode.GetCommand(Control(f, 1)));
            // Index 3 is past the three listed values, so there is no command.
            Assert.Null(mode.GetCommand(Control(f, 3)));
            // With a climate parent, the control at index 1 is expected to carry the heat mode
            // use.
            Assert.Equal(EControlUse.ThermModeHeat, _fx.Host.Controls[f.Ref][1].ControlUse);
        }

        [Fact]
        public void Numeric_ScalesBrightnessConvertsTemperatureAndColorTemperature()
        {
            var light = new ExposeSpecific { Type = EExposeType.Light };
            var (bri, b) = Map(new ExposeNumeric { Name = "brightness", Property = "brightness", Access = 7, ValueMin = 0, ValueMax = 254 }, light);
            // 127 on a 0 to 254 range is 127 / 254 × 100 = 50 percent; GetCommand reverses it, 50
            // × 254 / 100 = 127.
            bri.UpdateFeatureValues(127L);
            Assert.Equal(50, b.Value);
            Assert.Equal(127.0, ((FeatureMappingNumeric)bri).GetCommand(50.0));

            // The server shows °F unless its settings say otherwise.
            var (temp, t) = Map(new ExposeNumeric { Name = "temperature", Property = "temperature", Access = 1, Unit = "°C" });
            // 20 °C × 9 / 5 + 32 = 68 °F, and GetCommand converts 68 back to 20.
            temp.UpdateFeatureValues(20.0);
            Assert.Equal(68, t.Value);
            Assert.Equal(20.0, ((FeatureMappingNumeric)temp).GetCommand(68.0));

            // Set on the shared controller before the mapping is built, so the mapping is created
            // in Kelvin; the finally block restores Mired for other tests.
            _fx.Controller.ColorTemperatureUnit = EColorTemperatureUnit.Kelvin;
            try
            {
                var (ct, c) = Map(new ExposeNumeric { Name = "color_temp", Property = "color_temp", Access = 7, Unit = "mired", ValueMin = 153, ValueMax = 500 }, light);
                // 1,000,000 / 250 mired = 4000 K.
                ct.UpdateFeatureValues(250L);
                Assert.Equal(4000, c.Value);
                Assert.Equal(250.0, ct.GetCommand(Control(c, 4000)));
                // The bounds swap ends: the 500 mired maximum becomes the 2000 K minimum, and
                // 1,000,000 / 153 ≈ 6535.9 is rounded to the 6536 K maximum.
                var range = _fx.Host.Controls[c.Ref].Single().TargetRange;
                Assert.Equal((2000.0, 6536.0), (range.Min, range.Max));
            }
            finally
            {
                _fx.Controller.ColorTemperatureUnit = EColorTemperatureUnit.Mired;
            }
        }

        [Fact]
        public void Composite_SubFeatureAfterAnUnmappedOneIsStillCreated()
        {
            // The List sub-feature comes first and makes no feature; Map's Single only passes if
            // heat was still created after it, and its subproperty extra data names the
            // sub-feature the feature belongs to.
            var (_, f) = Map(new ExposeComposite { Name = "schedule", Property = "schedule", Access = 7, Features = new List<ExposeGeneric> {
                new ExposeGeneric { Type = EExposeType.List, Name = "days", Property = "days", Access = 7 },
                new ExposeNumeric { Name = "heat", Property = "heat", Access = 7 } } });
            Assert.Equal("heat", Utils.GetExtraData(f, "subproperty"));
        }

        [Fact]
        public void Color_PickerSendsHueSaturationWithBrightnessAndValuesSpreadToSubFeatures()
        {
            // Parsed with ExposeJsonConverter so the exposes become typed objects: a light with
            // brightness and a color_hs composite of hue and saturation.
            var device = JsonConvert.DeserializeObject<Device>(@"{ ieee_address: '0xhs', friendly_name: 'hs lamp', type: 'Router',
                definition: { model: 'M', vendor: 'V', exposes: [ { type: 'light', features: [
                  { type: 'numeric', name: 'brightness', property: 'brightness', access: 7, value_min: 0, value_max: 254 },
                  { type: 'composite', name: 'color_hs', property: 'color', access: 7, features: [
                    { type: 'numeric', name: 'hue', property: 'hue', access: 7 },
                    { type: 'numeric', name: 'saturation', property: 'saturation', access: 7 } ] } ] } ] } }", new ExposeJsonConverter());
            var dm = new DeviceMapping(device);
            // Registered in the shared controller's table for this test only; the finally block
            // removes it so tests that walk DeviceMappings, such as the poll timer test, do not
            // see this address.
            _fx.Controller.DeviceMappings[device.IeeeAddress] = dm;
            try
            {
                dm.CreateUpdateHsDevice(true);
                var picker = _fx.Host.Feature(dm.HsDeviceRef, "Color");

                // "800000" is a hex RGB value with red at 0x80 and no green or blue, so hue 0 and
                // saturation 100; the test also expects a brightness of 127.5 and state ON in the
                // same command.
                var cmd = dm.GetCommand(new List<ControlEvent> { new ControlEvent(picker.Ref) { ControlString = "800000" } });

                var color = (Dictionary<string, object>)cmd["color"];
                Assert.Equal((0.0, 100.0), ((double)color["hue"], (double)color["saturation"]));
                Assert.Equal(127.5, cmd["brightness"]);
                Assert.Equal("ON", cmd["state"]);

                // A colour object from the bridge is spread over the separate Hue and Saturation
                // features.
                dm.UpdateFeatureValues(new Dictionary<string, object> { { "color", JObject.Parse("{ hue: 120, saturation: 50 }") } });
                Assert.Equal(120, _fx.Host.Feature(dm.HsDeviceRef, "Hue").Value);
                Assert.Equal(50, _fx.Host.Feature(dm.HsDeviceRef, "Saturation").Value);
            }
            finally
            {
                _fx.Controller.DeviceMappings.Remove(device.IeeeAddress);
            }
        }
    }
}
