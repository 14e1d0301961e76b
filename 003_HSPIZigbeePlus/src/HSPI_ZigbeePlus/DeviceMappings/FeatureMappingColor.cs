/*
 * Extends the composite mapping for a color expose with one extra HomeSeer feature that holds a
 * color picker. CreateUpdateHsFeatures first sets up the sub-property features through the base
 * class, then the picker feature under the same version rule. GetCommands turns a picked hex color
 * into the payload the device expects: hue and saturation, x and y, or raw RGB. It may also add a
 * brightness value taken from the same color through the device's brightness mapping.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HSPI_ZigbeePlus.Util;
using Utils = HSPI_ZigbeePlus.Util.Utils;
using Zigbee2MqttNet.Models.Devices.Exposes;

namespace HSPI_ZigbeePlus.DeviceMappings
{
    internal class FeatureMappingColor : FeatureMappingComposite
    {
        /// <summary>
        /// Reference of the color picker feature, kept apart from the sub-property features held by
        /// the base class; 0 when none exists.
        /// </summary>
        private int _colorPickerFeatRef;

        public FeatureMappingColor(HsDevice dev, string ieeeAddress, ExposeComposite expose,
            ExposeSpecific specificParent) : base(
            dev, ieeeAddress, expose, specificParent)
        {
            // The composite expose is stored as the composite parent before the picker feature is
            // looked up.
            _compositeParent = expose;
            _colorPickerFeatRef = FindHsFeature(dev)?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                // Sub-property features are handled first; an exception there also skips the
                // picker setup, because both share this try block.
                base.CreateUpdateHsFeatures(dev, forceUpdate);

                if (_colorPickerFeatRef <= 0 || !_hs.DoesRefExist(_colorPickerFeatRef))
                {
                    // Created with value 0, the only value for which a status graphic is
                    // registered below, with an empty label.
                    _colorPickerFeatRef = CreateHsFeature(dev, 0);
                }

                var deviceVersion = Utils.GetDeviceVersion(_colorPickerFeatRef);
                if (deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly().GetName().Version ||
                    forceUpdate)
                {
                    // Update Features
                    _hs.ClearStatusControlsByRef(_colorPickerFeatRef);
                    _hs.ClearStatusGraphicsByRef(_colorPickerFeatRef);

                    StatusGraphic g;
                    StatusControl sc;

                    sc = new StatusControl(EControlType.ColorPicker);
                    sc.ControlUse = EControlUse.ColorControl;
                    _controller.HS.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    g = new StatusGraphic("images/HomeSeer/status/custom-color.png", 0, "");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, g);

                    Utils.SetDeviceType(_colorPickerFeatRef);
                    Utils.SetDeviceVersion(_colorPickerFeatRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
        }

        public override Dictionary<string, object> GetCommands(List<ControlEvent> controlEvents)
        {
            var payload = new Dictionary<string, object>();
            try
            {
                // Cleared when any event targets the color sub-property; if none does, the whole
                // list goes to the base class.
                var normalColor = true;
                foreach (var controlEvent in controlEvents)
                {
                    var subProperty = Utils.GetExtraData(controlEvent.TargetRef, "subproperty");
                    if (subProperty == "color")
                    {
                        var colorValues = new Dictionary<string, object>();
                        // The picker delivers its color as a hex string, which is parsed into red,
                        // green and blue.
                        var rgb = RgbColor.FromHexString(controlEvent.ControlString);
                        double brightnessValue = 1;
                        var needsBrightness = false;

                        // HS or XY values are sent only when the expose is color_hs or color_xy
                        // and the controller option to set brightness from the color is on;
                        // otherwise raw r, g and b are sent and brightness is left alone.
                        if (_expose.Name == "color_hs" && _controller.SetBrightnessFromRgbColor)
                        {
                            var hsv = ColorConverter.RgbToHsv(rgb);
                            colorValues["hue"] = Math.Round(hsv.Hue, 2);
                            // Saturation is scaled by 100 and rounded to two places, so a fraction
                            // of 0.5 is sent as 50; hue keeps two decimals, and x and y keep four.
                            colorValues["saturation"] = Math.Round(hsv.Saturation * 100, 2);
                            brightnessValue = hsv.Value;
                            needsBrightness = true;
                        }
                        else if (_expose.Name == "color_xy" && _controller.SetBrightnessFromRgbColor)
                        {
                            var xy = ColorConverter.RgbToXy(rgb);
                            colorValues["x"] = Math.Round(xy.X, 4);
                            colorValues["y"] = Math.Round(xy.Y, 4);
                            brightnessValue = xy.Brightness;
                            needsBrightness = true;
                        }
                        else
                        {
                            colorValues["r"] = rgb.R;
                            colorValues["g"] = rgb.G;
                            colorValues["b"] = rgb.B;
                        }

                        payload[subProperty] = colorValues;

                        if (needsBrightness)
                        {
                            // Brightness goes through the device's numeric brightness mapping with
                            // the value scaled by 100, so 0.5 is passed as 50; without such a
                            // mapping, no brightness entry is added.
                            var bri = DeviceMapping.GetFeatureMapping("brightness") as FeatureMappingNumeric;
                            if (bri != null)
                            {
                                payload["brightness"] = bri.GetCommand(brightnessValue * 100);
                            }
                        }

                        normalColor = false;
                    }
                }

                // When a color event was present, only the color and brightness entries are
                // returned, and the other events in the same list are not sent.
                if (normalColor)
                {
                    return base.GetCommands(controlEvents);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }

            return payload;
        }
    }
}
