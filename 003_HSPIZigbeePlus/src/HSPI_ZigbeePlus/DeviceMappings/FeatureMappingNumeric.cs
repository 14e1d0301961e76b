/*
 * Maps one numeric Zigbee2MQTT expose onto a single HomeSeer feature and converts values in both
 * directions. The constructor looks up an existing feature reference. CreateUpdateHsFeatures
 * creates the feature if it is absent, then rebuilds its controls, status graphics and type
 * whenever the stored version is missing or older than the running plugin, or a rebuild is forced.
 * UpdateFeatureValues converts incoming device values for display, and GetCommand applies the
 * inverse conversion to slider values. Both directions share the same rules: Celsius temperatures
 * become Fahrenheit when the global scale setting is on, brightness becomes a percent of the
 * expose's range, and mired color temperatures become Kelvin when the controller's color unit is
 * Kelvin.
 */
using System;
using System.Reflection;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZigbeePlus.Util;
using Zigbee2MqttNet.Models.Devices.Exposes;
using HSControl = HomeSeer.PluginSdk.Devices.Controls;


namespace HSPI_ZigbeePlus.DeviceMappings
{
    class FeatureMappingNumeric : FeatureMappingBase
    {
        /// <summary>
        /// Fallback bounds for GetMinValue and GetMaxValue when the expose gives no limit and its
        /// name has no specific default.
        /// </summary>
        private const double DEFAULT_MIN_VALUE = -10_000.0;
        private const double DEFAULT_MAX_VALUE = 10_000.0;

        /// <summary>
        /// Typed view of _expose, used to read ValueMin, ValueMax, ValueStep and Unit.
        /// </summary>
        private new ExposeNumeric _exposeNumeric
        {
            get { return _expose as ExposeNumeric; }
        }
        /// <summary>
        /// HomeSeer reference of the backing feature. 0 means none has been found yet, and
        /// UpdateFeatureValues and GetCurrentValue do nothing while it is not positive.
        /// </summary>
        private int _featRef;
        /// <summary>
        /// Cached global Fahrenheit setting. It is read only for temperature exposes, so it keeps
        /// its default false for everything else. It is re-read on each rebuild so that a changed
        /// setting takes effect.
        /// </summary>
        private bool _globalTempScaleF;


        public FeatureMappingNumeric(HsDevice dev, string ieeeAddress, ExposeNumeric expose, ExposeSpecific specificParent, ExposeComposite compositeParent)
            : base(ieeeAddress, expose, specificParent, compositeParent)
        {
            // Reuses a feature already on the device if the lookup finds one; otherwise leaves 0
            // so that CreateUpdateHsFeatures creates it.
            _featRef = FindHsFeature(dev)?.Ref ?? 0;
            if (IsTemperature())
            {
                // The INI default "True" means Fahrenheit unless the setting says otherwise.
                _globalTempScaleF = Convert.ToBoolean(_hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini"));
            }
        }


        public override void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                // Also recreates the feature when the stored reference no longer exists in
                // HomeSeer.
                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    _featRef = CreateHsFeature(dev);
                }

                Version version = Utils.GetDeviceVersion(_featRef);
                // The entry assembly version is stamped on the feature at the end of the rebuild,
                // so this block runs once after each plugin upgrade unless forceUpdate is set.
                if (((version == null) || (version < Assembly.GetEntryAssembly().GetName().Version)) | forceUpdate)
                {
                    if (IsTemperature())
                    {
                        _globalTempScaleF = Convert.ToBoolean(_hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini"));
                    }
                    // Clearing first keeps repeated rebuilds from stacking duplicate controls and
                    // graphics.
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);
                    StatusGraphic sg;

                    // Brightness always uses a fixed 0–100 percent scale, whatever the device's
                    // own range; UpdateFeatureValues and GetCommand rescale between the two.
                    if (_expose.Name == "brightness")
                    {
                        if (_expose.IsWritable())
                        {
                            ValueRange vr = new ValueRange(0.0, 100.0) { Suffix = " %", DecimalPlaces = GetDecimalPlaces() };
                            HSControl.StatusControl sc = new HSControl.StatusControl(HSControl.EControlType.ValueRangeSlider) { IsRange = true, TargetRange = vr, ControlUse = HSControl.EControlUse.Dim };
                            _hs.AddStatusControlToFeature(_featRef, sc);
                        }
                        if (_expose.IsPublished())
                        {
                            sg = new StatusGraphic("images/HomeSeer/status/off.gif", 0.0, "0 %");
                            _hs.AddStatusGraphicToFeature(_featRef, sg);
                            // Ten graphics cover the gaps between the exact values 0 and 100. i =
                            // 0 covers just above 0 up to 10 with dim-00, and i = 90 covers just
                            // above 90 up to 99.999 with dim-90, so 100 itself matches only the on
                            // graphic.
                            for (int i = 0; i < 100; i+=10)
                            {
                                ValueRange vr = new ValueRange(i + EPSILON, i == 90 ? 99.999 : i + 10) { Suffix = " %", DecimalPlaces = 0 };
                                sg = new StatusGraphic(string.Format("{0}dim-{1}.gif", ImagesStatusDir, i.ToString("D2")), vr);
                                _controller.HS.AddStatusGraphicToFeature(_featRef, sg);
                            }
                            sg = new StatusGraphic("images/HomeSeer/status/on.gif", 100.0, "100 %");
                            _hs.AddStatusGraphicToFeature(_featRef, sg);
                        }
                    }
                    else
                    {
                        // Shared by the slider and the status graphic, so both show the same
                        // bounds, suffix and precision.
                        ValueRange vr = new ValueRange(GetMinValue(), GetMaxValue()) { Suffix = GetSuffix(), DecimalPlaces = GetDecimalPlaces() };

                        if (_expose.IsWritable())
                        {
                            HSControl.StatusControl sc = new HSControl.StatusControl(HSControl.EControlType.ValueRangeSlider) { IsRange = true, TargetRange = vr };
                            // Only thermostat heat and cool setpoints get a ControlUse; every
                            // other writable numeric is a plain slider.
                            if (IsThermostatHeatingSetpoint())
                            {
                                sc.ControlUse = HSControl.EControlUse.HeatSetPoint;
                            }
                            else if (IsThermostatCoolingSetpoint())
                            {
                                sc.ControlUse = HSControl.EControlUse.CoolSetPoint;
                            }
                            _hs.AddStatusControlToFeature(_featRef, sc);
                        }
                        if (_expose.IsPublished())
                        {
                            // Case-insensitive match, so any expose with battery anywhere in its
                            // name gets the five-level icon set.
                            if (_expose.Name.ToLower().Contains("battery"))
                            {
                                for (int i = 0; i <= 100; i += 25)
                                {
                                    // Splits the range into five equal bands of 25 step units
                                    // each. For 0–100 the step is 0.8, so battery_0 covers
                                    // 0–19.999, battery_25 covers 20–39.999, battery_50 covers
                                    // 40–59.999, battery_75 covers 60–79.999 and battery_100
                                    // covers 80–100. Subtracting EPSILON keeps neighbouring bands
                                    // from overlapping.
                                    double stepSize = (vr.Max - vr.Min) / 125.0;
                                    ValueRange vrImg = new ValueRange(vr.Min + i * stepSize, i == 100 ? vr.Max : vr.Min + (i + 25) * stepSize - EPSILON)
                                    {
                                        DecimalPlaces = vr.DecimalPlaces,
                                        Suffix = vr.Suffix
                                    };
                                    sg = new StatusGraphic(string.Format("{0}battery_{1}.png", ImagesStatusDir, i), vrImg);
                                    _hs.AddStatusGraphicToFeature(_featRef, sg);
                                }
                            }
                            else
                            {
                                // Any other published numeric gets a single graphic spanning the
                                // whole range, with its image chosen by name.
                                sg = new StatusGraphic(GetImage(), vr.Min, vr.Max) { TargetRange = vr };
                                _hs.AddStatusGraphicToFeature(_featRef, sg);
                            }
                        }
                    }
                    // Only light brightness and switch position are displayed as a slider.
                    if ((_expose.Name == "brightness" && _specificParent?.Type == EExposeType.Light) ||
                        (_expose.Name == "position" && _specificParent?.Type == EExposeType.Switch))
                    {
                        // Show slider
                        _hs.UpdatePropertyByRef(_featRef, EProperty.FeatureDisplayType, EFeatureDisplayType.ShowSlider);
                    }

                    // Anything that is not a thermostat local temperature or setpoint keeps type 0
                    // and category 0.
                    int hsApiType = 0;
                    int hsDevCategory = 0;
                    if (IsThermostatLocalTemperature())
                    {
                        // Local temp
                        hsApiType = 16; // HomeSeer's ApiTstat
                        hsDevCategory = 0; // Air Temperature
                    }
                    else if (IsThermostatHeatingSetpoint())
                    {
                        // Heat set point
                        hsApiType = 17;
                        hsDevCategory = 1; // HomeSeer's DCR heat
                    }
                    else if (IsThermostatCoolingSetpoint())
                    {
                        // Cool set point
                        hsApiType = 17;
                        hsDevCategory = 2; //HomeSeer's DCR cool
                    }
                    Utils.SetDeviceType(_featRef, EApiType.Feature, hsApiType, hsDevCategory);

                    // Stamped last, so if an earlier step throws, the old version remains and the
                    // rebuild is retried on the next call.
                    Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so the caller never sees a failed rebuild.
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }


        public override void UpdateFeatureValues(object value)
        {
            try
            {
                if (_featRef > 0)
                {
                    double dVal = Convert.ToDouble(value);
                    // At most one of these conversions applies; they mirror those in
                    // GetCommand(double).
                    if (IsFahrenheitTemperature())
                    {
                        dVal = Utils.ConvertCtoF(dVal, 1);
                    }
                    else if (_expose.Name == "brightness")
                    {
                        // Brightness is stored as a percent of the expose's own range, to match
                        // the 0–100 slider and the dim graphics.
                        dVal = Utils.CustomScaleValueToPercent(dVal, GetMinValue(), GetMaxValue(), 2);
                    }
                    else if (IsKelvinColorTemperature())
                    {
                        // Truncated to a whole mired value before conversion.
                        dVal = Utils.ConvertMiredToKelvin((int)dVal);
                    }
                    _hs.UpdateFeatureValueByRef(_featRef, dVal);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }


        /// <summary>
        /// Converts a HomeSeer control value back to the device's unit, undoing
        /// UpdateFeatureValues. Returns the boxed double, or null if a conversion throws.
        /// </summary>
        public object GetCommand(double dValue)
        {
            object value = null;
            try
            {
                if (IsFahrenheitTemperature())
                {
                    dValue = Utils.ConvertFtoC(dValue, 1);
                }
                else if (_expose.Name == "brightness")
                {
                    dValue = Utils.PercentToCustomScaleValue(dValue, GetMinValue(), GetMaxValue(), 2);
                }
                else if (IsKelvinColorTemperature())
                {
                    dValue = Utils.ConvertKelvinToMired((int)dValue);
                }
                value = dValue;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
            return value;
        }


        /// <summary>
        /// The control event carries the slider value, so this only delegates to the numeric
        /// overload.
        /// </summary>
        public override object GetCommand(HSControl.ControlEvent cc)
        {
            return GetCommand(cc.ControlValue);
        }


        /// <summary>
        /// Reads the feature's current value from HomeSeer, or returns null when no feature
        /// reference is known.
        /// </summary>
        public double? GetCurrentValue()
        {
            if (_featRef > 0)
            {
                return (double)_hs.GetPropertyByRef(_featRef, EProperty.Value);
            }
            return null;
        }


        /// <summary>
        /// Lower bound in HomeSeer's display units. Precedence: the reversed Kelvin case, then
        /// ValueMin (converted to Fahrenheit when the global scale is on), then fixed defaults for
        /// hue, saturation and the x/y color coordinates, then DEFAULT_MIN_VALUE.
        /// </summary>
        private double GetMinValue()
        {
            // A higher mired value means a lower Kelvin value, so the device's largest mired value
            // becomes the smallest Kelvin bound. A missing or non-positive ValueMax skips this and
            // falls through to the general rules.
            if (IsKelvinColorTemperature() && _exposeNumeric.ValueMax.HasValue && _exposeNumeric.ValueMax > 0)
            {
                // Kelvin/Mired reversed. ValueMax becomes ValueMin and vice-versa.
                return Utils.ConvertMiredToKelvin((int)_exposeNumeric.ValueMax.Value);
            }

            if (_exposeNumeric.ValueMin.HasValue)
            {
                if (IsFahrenheitTemperature())
                {
                    return Utils.ConvertCtoF(_exposeNumeric.ValueMin.Value, 1);
                }
                return _exposeNumeric.ValueMin.Value;
            }
            else if (_exposeNumeric.Name == "hue")
            {
                return 0.0;
            }
            else if (_exposeNumeric.Name == "saturation")
            {
                return 0.0;
            }
            else if (_exposeNumeric.Name == "x")
            {
                return 0.0;
            }
            else if (_exposeNumeric.Name == "y")
            {
                return 0.0;
            }

            return DEFAULT_MIN_VALUE;
        }


        /// <summary>
        /// Upper bound, mirroring GetMinValue: the Kelvin case takes the smallest mired value;
        /// otherwise it uses ValueMax, then name defaults such as 360 for hue, then
        /// DEFAULT_MAX_VALUE.
        /// </summary>
        private double GetMaxValue()
        {
            if (IsKelvinColorTemperature() && _exposeNumeric.ValueMin.HasValue && _exposeNumeric.ValueMin > 0)
            {
                // Kelvin/Mired reversed. ValueMax becomes ValueMin and vice-versa.
                return Utils.ConvertMiredToKelvin((int)_exposeNumeric.ValueMin.Value);
            }

            if (_exposeNumeric.ValueMax.HasValue)
            {
                if(IsFahrenheitTemperature())
                {
                    return Utils.ConvertCtoF(_exposeNumeric.ValueMax.Value, 1);
                }
                return _exposeNumeric.ValueMax.Value;
            }
            else if (_exposeNumeric.Name == "hue")
            {
                return 360.0;
            }
            else if (_exposeNumeric.Name == "saturation")
            {
                return 100.0;
            }
            else if (_exposeNumeric.Name == "x")
            {
                return 1.0;
            }
            else if (_exposeNumeric.Name == "y")
            {
                return 1.0;
            }

            return DEFAULT_MAX_VALUE;
        }


        /// <summary>
        /// Display suffix with a leading space. Temperature follows the global scale rather than
        /// the expose's unit, so a Celsius expose shows °F when Fahrenheit is on, matching the
        /// converted values.
        /// </summary>
        private string GetSuffix()
        {
            if (IsTemperature())
            {
                if (!_globalTempScaleF)
                {
                    return " °C";
                }
                return " °F";
            }
            else if (IsKelvinColorTemperature())
            {
                return " K";
            }
            else if (!string.IsNullOrEmpty(_exposeNumeric.Unit))
            {
                return " " + _exposeNumeric.Unit;
            }
            else if (_exposeNumeric.Name == "hue")
            {
                return " °";
            }
            else if (_exposeNumeric.Name == "saturation")
            {
                return " %";
            }

            return "";
        }


        /// <summary>
        /// Image for the single whole-range status graphic. Name checks run in this order, and the
        /// humidity and count tests are case-sensitive substring matches.
        /// </summary>
        private string GetImage()
        {
            if (_exposeNumeric.Name == "hue")
            {
                return "images/HomeSeer/status/custom-color.png";
            }
            else if (_exposeNumeric.Name == "saturation")
            {
                return "images/HomeSeer/status/custom-color.png";
            }
            else if (_exposeNumeric.Name == "x")
            {
                return "images/HomeSeer/status/custom-color.png";
            }
            else if (_exposeNumeric.Name == "y")
            {
                return "images/HomeSeer/status/custom-color.png";
            }

            else if (IsTemperature())
            {
                return "images/HomeSeer/status/Thermometer-50.png";
            }
            else if (_exposeNumeric.Name == "voltage")
            {
                return "images/HomeSeer/status/electricity.gif";
            }
            else if (_exposeNumeric.Name == "linkquality" && Version.TryParse(_hs.Version(), out Version hsVersion) && hsVersion >= new Version("4.2.18.20"))
            {
                return "images/HomeSeer/status/Signal-Strength-Icon.png";
            }
            else if (_exposeNumeric.Name.Contains("humidity"))
            {
                return "images/HomeSeer/status/water.gif";
            }
            else if (_exposeNumeric.Name.Contains("count"))
            {
                return "images/HomeSeer/status/counters.png";
            }
            return "images/HomeSeer/status/nostatus.gif";
        }


        /// <summary>
        /// Fahrenheit always gets one decimal. Otherwise x and y get two, and precision follows
        /// ValueStep: a step of 0.5 gives 1, 0.05 gives 2, and a missing or whole step gives 0.
        /// </summary>
        private int GetDecimalPlaces()
        {
            if (IsFahrenheitTemperature())
            {
                return 1;
            }
            else if (_exposeNumeric.Name == "x" || _exposeNumeric.Name == "y")
            {
                return 2;
            }
            else if (_exposeNumeric.ValueStep > 0 && _exposeNumeric.ValueStep < 1)
            {
                if (_exposeNumeric.ValueStep < 0.1)
                {
                    return 2;
                }
                return 1;
            }
            return 0;
        }


        /// <summary>
        /// Counts as a temperature only when the name contains temperature or setpoint and the unit
        /// ends in C. An expose with no unit is not treated as temperature and gets no scale
        /// conversion.
        /// </summary>
        private bool IsTemperature()
        {
            if (_exposeNumeric.Name.ToLower().Contains("temperature") || _exposeNumeric.Name.ToLower().Contains("setpoint"))
            {
                if (!string.IsNullOrEmpty(_exposeNumeric.Unit))
                {
                    return _exposeNumeric.Unit.EndsWith("C");
                }
            }
            return false;
        }


        /// <summary>
        /// Only Celsius temperature exposes are converted, and only while the global Fahrenheit
        /// setting is on.
        /// </summary>
        private bool IsFahrenheitTemperature()
        {
            return IsTemperature() && _globalTempScaleF;
        }


        /// <summary>
        /// Matches these setpoint names only under a thermostat expose; the same names elsewhere
        /// get no thermostat control use or type.
        /// </summary>
        private bool IsThermostatHeatingSetpoint()
        {
            if (_specificParent?.Type == EExposeType.Thermostat &&
                (_expose?.Name == "occupied_heating_setpoint" || _expose?.Name == "current_heating_setpoint"))
            {
                return true;
            }
            return false;
        }


        private bool IsThermostatCoolingSetpoint()
        {
            if (_specificParent?.Type == EExposeType.Thermostat &&
                (_expose?.Name == "occupied_cooling_setpoint" || _expose?.Name == "current_cooling_setpoint"))
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// Only a thermostat's local_temperature gets the thermostat temperature type.
        /// </summary>
        private bool IsThermostatLocalTemperature()
        {
            if ((_specificParent?.Type == EExposeType.Thermostat) && 
                (_expose?.Name == "local_temperature"))
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// True only when the controller-wide unit is Kelvin, the name contains color_temp and the
        /// unit is mired in any letter case. This gates the mired/Kelvin conversion in both
        /// directions and the swapped bounds.
        /// </summary>
        private bool IsKelvinColorTemperature()
        {
            return _controller.ColorTemperatureUnit == EColorTemperatureUnit.Kelvin 
                   && _exposeNumeric.Name.ToLower().Contains("color_temp") 
                   && !string.IsNullOrEmpty(_exposeNumeric.Unit) && _exposeNumeric.Unit.ToLower() == "mired";
        }
    }
}
