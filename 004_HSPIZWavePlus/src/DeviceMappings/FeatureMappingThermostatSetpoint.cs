/*
 * Maps the setpoint values of a thermostat setpoint command class to HomeSeer features, one
 * feature per value ID, and converts temperatures between each value's own unit and the
 * plugin-wide Fahrenheit/Celsius setting. Feature refs and per-value unit flags share one key
 * format, "property-propertyKey" (for example "setpoint-1"), which links construction, feature
 * creation, value updates, commands and polling. The constructor recovers refs from features
 * already on the device. CreateUpdateHsFeatures then creates any missing features and rebuilds
 * their controls when the stored feature version is out of date. Device values go through
 * ConvertToHSScale, and GetCommandValue converts commands the opposite way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    class FeatureMappingThermostatSetpoint : FeatureMappingBase
    {
        /// <summary>
        /// Button values for the - and + controls; 1000 and 1001 lie outside both setpoint ranges
        /// (40–90 and 4–32), so GetCommandValue can tell them apart from a value picked in the
        /// dropdown.
        /// </summary>
        const int CTRL_VALUE_MINUS = 1000;
        const int CTRL_VALUE_PLUS = 1001;

        const string PROPERTY_SETPOINT = "setpoint";

        /// <summary>
        /// Maps "property-propertyKey" to a HomeSeer feature ref; the same key format is rebuilt in
        /// every method and split again in GetValueIdForPolling.
        /// </summary>
        Dictionary<string, int> _featRefs;
        /// <summary>
        /// Per value key, true when the device reports that value in Fahrenheit; set to true
        /// whenever the unit text has no "C", including when no unit is known.
        /// </summary>
        Dictionary<string, bool> _valueTempScaleF;
        /// <summary>
        /// Plugin-wide display scale read from settings.ini, true meaning Fahrenheit; the default
        /// "True" applies when the setting is absent.
        /// </summary>
        bool _globalTempScaleF;

        public FeatureMappingThermostatSetpoint(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) 
        : base(network, node, endpoint, cc, valueIds)
        {
            // Find feats that exist.
            var featList = FindAllHsFeature(dev);

            // Refs are keyed by the property and property_key stored as extra data on each
            // existing feature, so a feature built by an earlier run is found again under the same
            // key.
            _featRefs = new Dictionary<string, int>();
            foreach (var feat in featList)
            {
                string property = Utils.GetExtraData(feat, "property");
                string property_key = Utils.GetExtraData(feat, "property_key");
                // A later feature with the same key replaces an earlier one in the map.
                _featRefs[property + "-" + property_key] = feat.Ref;
            }

            // The setting is read once here and cached; only a control rebuild in
            // CreateUpdateHsFeatures reads it again, so ConvertToHSScale and the step size for -
            // and + use this cached value until then.
            _globalTempScaleF = Convert.ToBoolean(_hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini"));
            _valueTempScaleF = new Dictionary<string, bool>();

            foreach (ValueID vi in _valueIds)
            {
                var property = Convert.ToString(vi.property);
                var propertyKey = Convert.ToInt32(vi.propertyKey);
                var valueKey = string.Format("{0}-{1}", property, propertyKey);

                string unit = "";
                string label = property;
                // The property key doubles as the default setpoint type, e.g. key 2 gives type 2;
                // metadata with a ccSpecific setpointType overrides it.
                var setpointType = (EThermostatSetpointType)(byte)propertyKey;

                GetValueMetada(vi, ref label, ref unit, ref setpointType);

                // Example: unit "°C" gives false (Celsius), while "°F" or an empty unit gives true
                // (Fahrenheit).
                _valueTempScaleF[valueKey] = !unit.Contains("C");
            }
        }

        /// <summary>
        /// Fills label, unit and setpoint type from cached metadata only where the metadata has a
        /// non-empty or present value, so the caller's defaults survive otherwise; exceptions are
        /// logged and leave the defaults in place.
        /// </summary>
        void GetValueMetada(ValueID vid, ref string label, ref string unit, ref EThermostatSetpointType setpointType)
        {
            try
            {
                var md = _node.GetValueMetadataFromCache(vid);
                if (md != null)
                {
                    if (!string.IsNullOrEmpty(md.label))
                    {
                        label = md.label;
                    }

                    if (!string.IsNullOrEmpty(md.unit))
                    {
                        unit = md.unit;
                    }

                    if (md.ccSpecific != null && md.ccSpecific.ContainsKey("setpointType"))
                    {
                        setpointType = (EThermostatSetpointType)Convert.ToByte(md.ccSpecific["setpointType"]);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Works through each value ID separately, and a failure in one is logged without stopping
        /// the rest. For each value it refreshes the unit flag, optionally migrates a legacy
        /// feature, creates the feature if needed, and rebuilds controls when the version check or
        /// forceUpdate asks for it.
        /// </summary>
        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            foreach (var vi in _valueIds)
            {
                try
                {
                    var property = Convert.ToString(vi.property);
                    var propertyKey = Convert.ToInt32(vi.propertyKey);
                    var valueKey = string.Format("{0}-{1}", property, propertyKey);

                    string unit = "";
                    string label = property;
                    var setpointType = (EThermostatSetpointType)(byte)propertyKey;
                    GetValueMetada(vi, ref label, ref unit, ref setpointType);

                    // The unit flag is refreshed on every call, so ConvertToHSScale below sees the
                    // current metadata unit.
                    _valueTempScaleF[valueKey] = !unit.Contains("C");

                    if (updateLegacyDev)
                    {
                        // If legacy dev and feature already exists, update property if it's a new version.
                        var newFeatRef = UpdateLegacyHsFeature(dev, label, property, propertyKey.ToString(), (byte)setpointType, -1, -1);
                        // A non-positive result means no legacy feature was migrated, and the
                        // existing ref is kept.
                        if (newFeatRef > 0)
                        {
                            _featRefs[valueKey] = newFeatRef;
                        }
                    }

                    // Creates the feature when no ref is known or the known ref no longer exists
                    // in HomeSeer.
                    if (!_featRefs.ContainsKey(valueKey) || !_hs.DoesRefExist(_featRefs[valueKey]))
                    {
                        // Create feature for new device as well as legacy devices that don't already have a feature.
                        var val = _node.GetValueFromCache<double>(vi) ?? 0;
                        // The initial value is the cached device value, or 0 if none is cached,
                        // converted to the display scale. For example, 21 from a Celsius device is
                        // converted with ConvertCtoF when the global scale is Fahrenheit.
                        val = ConvertToHSScale(valueKey, val);
                        _featRefs[valueKey] = CreateHsFeature(dev, label, val, property, propertyKey.ToString());
                    }

                    // Check feature version and update to new version if necessary.
                    var featVersion = Utils.GetDeviceVersion(_featRefs[valueKey]);
                    // Controls are rebuilt only when the feature has no version, an older version
                    // than the running assembly, or forceUpdate is set; SetDeviceVersion at the
                    // end stops the next call from doing it again.
                    if ((featVersion == null || featVersion < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
                    {

                        // Re-read so that the rebuilt range, suffix and later conversions follow
                        // the current setting.
                        _globalTempScaleF = Convert.ToBoolean(_hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini"));

                        // Clearing first keeps the controls and graphics from being added again on
                        // each rebuild.
                        _hs.ClearStatusControlsByRef(_featRefs[valueKey]);
                        _hs.ClearStatusGraphicsByRef(_featRefs[valueKey]);

                        StatusControl sc;
                        StatusGraphic sg;

                        // Status Control for min and max value
                        var tr = _globalTempScaleF ? new ValueRange(40.0, 90.0) : new ValueRange(4, 32);
                        tr.Suffix = _globalTempScaleF ? "°F" : "°C";
                        tr.DecimalPlaces = 1;
                        sc = new StatusControl(EControlType.ValueRangeDropDown);
                        sc.IsRange = true;
                        sc.TargetRange = tr;
                        // Only heating and cooling setpoints get a control use; other types keep
                        // the default.
                        if (setpointType == EThermostatSetpointType.Heating)
                        {
                            sc.ControlUse = EControlUse.HeatSetPoint;
                        }
                        else if (setpointType == EThermostatSetpointType.Cooling)
                        {
                            sc.ControlUse = EControlUse.CoolSetPoint;
                        }
                        // The dropdown is placed on the first row, ahead of the - and + buttons at
                        // positions 3 and 4.
                        sc.Location = new ControlLocation(1, 1, 2);
                        _hs.AddStatusControlToFeature(_featRefs[valueKey], sc);

                        // Status Control for -
                        sc = new StatusControl(EControlType.Button);
                        sc.TargetValue = CTRL_VALUE_MINUS;
                        sc.Label = "-";
                        sc.ControlUse = (EControlUse)35;
                        // The button values 1000 and 1001 are marked as not valid status values,
                        // so they are never shown as the feature's status.
                        sc.IsInvalidStatusTarget = true;
                        sc.Location = new ControlLocation(1, 3, 1);
                        _hs.AddStatusControlToFeature(_featRefs[valueKey], sc);

                        // Status Control for +
                        sc = new StatusControl(EControlType.Button);
                        sc.TargetValue = CTRL_VALUE_PLUS;
                        sc.Label = "+";
                        sc.ControlUse = (EControlUse)34;
                        sc.IsInvalidStatusTarget = true;
                        sc.Location = new ControlLocation(1, 4, 1);
                        _hs.AddStatusControlToFeature(_featRefs[valueKey], sc);

                        // Status graphic.
                        sg = new StatusGraphic("images/HomeSeer/status/Thermometer-50.png", tr.Min, tr.Max);
                        sg.TargetRange = tr;
                        _hs.AddStatusGraphicToFeature(_featRefs[valueKey], sg);

                        // Update devive/feature type codes
                        int apiType = 17;
                        int subType = 0;
                        // Setpoint types not listed here keep subtype 0.
                        switch (setpointType)
                        {
                            case EThermostatSetpointType.Heating:
                                subType = 1;
                                break;
                            case EThermostatSetpointType.Cooling:
                                subType = 2;
                                break;
                            case EThermostatSetpointType.Dry_Air:
                                subType = 8;
                                break;
                            case EThermostatSetpointType.Moist_Air:
                                subType = 9;
                                break;
                            case EThermostatSetpointType.Auto_Changeover:
                                subType = 10;
                                break;
                            case EThermostatSetpointType.Energy_Save_Heating:
                                subType = 11;
                                break;
                            case EThermostatSetpointType.Energy_Save_Cooling:
                                subType = 12;
                                break;
                            case EThermostatSetpointType.Away_Heating:
                                subType = 13;
                                break;
                        }
                        Utils.SetDeviceType(_featRefs[valueKey],
                            EApiType.Feature,
                            apiType,
                            subType,
                            "",
                            CommandClassName);

                        Utils.SetDeviceVersion(_featRefs[valueKey], Assembly.GetEntryAssembly().GetName().Version);
                    }

                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogDebug(ex.ToString());
                }
            }
        }

        public override List<int> GetFeatureRefs()
        {
            // Includes every ref found or created, including refs recovered in the constructor
            // that match no current value ID.
            return _featRefs.Values.ToList();
        }

        /// <summary>
        /// Converts a device value into the global display scale only when the two units differ;
        /// for example, a Fahrenheit value with a Celsius global setting goes through ConvertFtoC.
        /// The key must already be in _valueTempScaleF.
        /// </summary>
        double ConvertToHSScale(string key, double value)
        {
            if (_valueTempScaleF[key] && !_globalTempScaleF)
            {
                value = Utils.ConvertFtoC(value, 1);
            }
            else if (!_valueTempScaleF[key] && _globalTempScaleF)
            {
                value = Utils.ConvertCtoF(value, 1);
            }
            return value;
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            var property = Convert.ToString(vu.property);
            var propertyKey = Convert.ToString(vu.propertyKey);
            // Builds the same "property-propertyKey" key that the constructor uses; updates for
            // unknown keys or non-positive refs are ignored.
            var valueKey = property + "-" + propertyKey;

            if(_featRefs.ContainsKey(valueKey) && _featRefs[valueKey] > 0)
            {
                var val = Convert.ToDouble(vu.NewValue);
                val = ConvertToHSScale(valueKey, val);
                _hs.UpdateFeatureValueByRef(_featRefs[valueKey], val);
            }
        }

        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            var property = Utils.GetExtraData(cc.TargetRef, "property");
            var propertyKey = Convert.ToInt32(Utils.GetExtraData(cc.TargetRef, "property_key"));
            var valueKey = string.Format("{0}-{1}", property, propertyKey);

            // ControlValue is already in the display scale, either picked in the dropdown or
            // computed from the +/- step below.
            double val = cc.ControlValue;
            // Handle +/- button and adjust the value.
            if (cc.ControlValue == CTRL_VALUE_MINUS || cc.ControlValue == CTRL_VALUE_PLUS)
            {
                HsFeature feat = _hs.GetFeatureByRef(cc.TargetRef);
                // The step follows the global scale: 1 degree Fahrenheit or 0.5 degree Celsius.
                // For example, + on 70 gives 71, and - on 21 (Celsius) gives 20.5.
                double stepAmount = _globalTempScaleF ? 1.0 : 0.5;
                if (cc.ControlValue == CTRL_VALUE_MINUS)
                {
                    stepAmount *= -1;
                }
                // The step is applied to the feature's current stored value, not to any pending
                // target.
                val = feat.Value + stepAmount;
            }
            
            // The reverse of ConvertToHSScale: converts the display value back into the device's
            // own unit before it is sent.
            if (_valueTempScaleF[valueKey] && !_globalTempScaleF)
            {
                val = Utils.ConvertCtoF(val, 1);
            }
            else if (!_valueTempScaleF[valueKey] && _globalTempScaleF)
            {
                val = Utils.ConvertFtoC(val, 1);
            }
            
            // The outgoing ValueID uses this mapping's endpoint and command class together with
            // the property and key read from the feature's extra data.
            return Tuple.Create(new ZWaveJS.NET.ValueID
            {
                property = property,
                propertyKey = propertyKey,
                endpoint = _endpoint.index,
                commandClass = _cc.id
            },
            val as object);
        }

        /// <summary>
        /// Looks up a ref by a linear search of _featRefs and splits its key at the last '-', so
        /// "setpoint-2" gives property "setpoint" and key 2; it returns null if no entry holds
        /// featRef.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            foreach(var kv in _featRefs)
            {
                if(kv.Value == featRef)
                {
                    var property = kv.Key.Substring(0, kv.Key.LastIndexOf('-'));
                    var propertyKey = Convert.ToInt32(kv.Key.Substring(kv.Key.LastIndexOf('-') + 1));

                    return new ValueID
                    {
                        commandClass = _cc.id,
                        endpoint = this._endpoint.index,
                        property = property,
                        propertyKey = propertyKey
                    };
                }
            }
            return null;
        }
    }
}
