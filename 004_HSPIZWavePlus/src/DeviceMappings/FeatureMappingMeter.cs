/*
 * Maps Z-Wave meter readings to HomeSeer features, one per meter value, keyed by property and
 * property key joined with a hyphen. CreateUpdateHsFeatures reads each value's cached metadata to
 * set range, unit, image, device type and reset buttons, rebuilding them when the stored version
 * is older than the running assembly. HandleValueUpdate writes new readings to the features and,
 * for electric kWh meters, turns the rise since the previous reading into HomeSeer energy records,
 * keeping the previous reading per key. GetCommandValue maps the reset buttons back to Z-Wave
 * reset values, and GetValueIdForPolling recovers a value id from a feature ref by splitting its
 * key.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Energy;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.Reflection;
using ZWaveJS.NET;
using HSPI_ZWavePlus.Util;
using System.Linq;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingMeter : FeatureMappingBase
    {
        /// <summary>
        /// Control value for reset button on property specific basis.
        /// </summary>
        private const int CONTROL_RESET = -1;

        /// <summary>
        /// Control value for reset button for all properties.
        /// </summary>
        private const int CONTROL_RESET_ALL = 0;

        /// <summary>
        /// Only values with this property become features; values with the reset property only
        /// decide which reset buttons are shown.
        /// </summary>
        private const string PROPERTY_VALUE = "value";
        private const string PROPERTY_RESET = "reset";

        /// <summary>
        /// Last kWh reading and its arrival time, kept per feature key to compute the next energy
        /// delta; DateTime.MinValue means no reading yet.
        /// </summary>
        private class EnergyUpdate
        {
            public DateTime DateTime { get; set; } = DateTime.MinValue;

            public double Value { get; set; }
        }

        /// <summary>
        /// Feature refs keyed as property-propertyKey, e.g. value-2 for the meter value with
        /// property key 2.
        /// </summary>
        private Dictionary<string, int> _featRefs;
        /// <summary>
        /// Previous kWh reading per feature key; an entry exists only after the first kWh update
        /// for that key.
        /// </summary>
        private Dictionary<string, EnergyUpdate> _latestEnergyUpdate;

        public FeatureMappingMeter(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            var features = FindAllHsFeature(dev);
            _featRefs = new Dictionary<string, int>();
            _latestEnergyUpdate = new Dictionary<string, EnergyUpdate>();

            // Every feature of the device is indexed, using the same key format as
            // CreateUpdateHsFeatures and HandleValueUpdate.
            foreach (var feature in features)
            {
                var property = feature.GetExtraData("property");
                var propertyKey = feature.GetExtraData("property_key");

                _featRefs[$"{property}-{propertyKey}"] = feature.Ref;
            }
        }

        /// <summary>
        /// Overwrites the ref arguments only where the cached metadata holds a value, so callers
        /// preset their defaults first; on any exception the error is logged and whatever was set
        /// before it is kept.
        /// </summary>
        private void GetValueMetada(ValueID vid, ref string label, ref int min, ref int max, ref string unit,
            ref EMeterType meterType, ref int scale, ref EMeterRateType rateType)
        {
            try
            {
                var metadata = _node.GetValueMetadataFromCache(vid, 20);
                if (metadata != null)
                {
                    if (!String.IsNullOrEmpty(metadata.label))
                    {
                        label = metadata.label;
                    }

                    var metaMin = metadata.min;
                    var metaMax = metadata.max;
                    // The range is taken only when both bounds exist and max exceeds min; a
                    // missing or inverted bound leaves the caller's default range.
                    if (metaMin.HasValue && metaMax.HasValue && metaMax > metaMin)
                    {
                        min = (int)metaMin;
                        max = (int)metaMax;
                    }

                    if (!String.IsNullOrEmpty(metadata.unit))
                    {
                        unit = metadata.unit;
                    }

                    // Meter type, scale and rate type come from the command-class-specific
                    // metadata; each is read as a byte and cast to its enum.
                    if (metadata.ccSpecific != null)
                    {
                        if (metadata.ccSpecific.ContainsKey("meterType"))
                        {
                            meterType = (EMeterType)Convert.ToByte(metadata.ccSpecific["meterType"]);
                        }

                        if (metadata.ccSpecific.ContainsKey("scale"))
                        {
                            scale = Convert.ToByte(metadata.ccSpecific["scale"]);
                        }

                        if (metadata.ccSpecific.ContainsKey("rateType"))
                        {
                            rateType = (EMeterRateType)Convert.ToByte(metadata.ccSpecific["rateType"]);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            foreach (var vid in _valueIds)
            {
                try
                {
                    var property = Convert.ToString(vid.property);
                    if (property != PROPERTY_VALUE)
                    {
                        continue;
                    }

                    // A key that cannot convert to an integer throws here; the exception is caught
                    // below and this value gets no feature.
                    var propertyKey = Convert.ToInt32(vid.propertyKey);

                    string key = $"{property}-{propertyKey}";
                    int meterMin = int.MinValue, meterMax = int.MaxValue;
                    string unit = "";
                    string label = property;
                    EMeterType meterType = EMeterType.Electric;
                    int scale = -1;
                    EMeterRateType rateType = EMeterRateType.Unknown;

                    GetValueMetada(vid, ref label, ref meterMin, ref meterMax, ref unit, ref meterType, ref scale, ref rateType);

                    // When a legacy feature is updated and returns a positive ref, that ref
                    // replaces the mapped one, so no second feature is created for the same value.
                    if (updateLegacyDev)
                    {
                        int legacyRef = UpdateLegacyHsFeature(dev, label, property, propertyKey.ToString(), (byte)meterType, -1, scale);
                        if (legacyRef > 0)
                        {
                            _featRefs[key] = legacyRef;
                        }
                    }

                    if (!_featRefs.ContainsKey(key) || !_hs.DoesRefExist(_featRefs[key]))
                    {
                        _featRefs[key] = CreateHsFeature(dev, label, 0, property, propertyKey.ToString());
                    }

                    var version = _featRefs[key].GetDeviceVersion();

                    // Because < binds tighter than |, the feature is rebuilt when no version is
                    // stored, when the stored one is older than the running assembly, or when
                    // forceUpdate is set.
                    if (version == null || version < Assembly.GetEntryAssembly().GetName().Version | forceUpdate)
                    {
                        _hs.ClearStatusControlsByRef(_featRefs[key]);
                        _hs.ClearStatusGraphicsByRef(_featRefs[key]);

                        // The graphic spans the metadata range, or the whole int range when none
                        // was given, and shows three decimals with the unit as suffix.
                        var graphic = new StatusGraphic(GetImage(meterType), meterMin, meterMax);
                        graphic.TargetRange.DecimalPlaces = 3;
                        graphic.TargetRange.Suffix = unit;
                        _hs.AddStatusGraphicToFeature(_featRefs[key], graphic);

                        StatusControl control;
                        var resetControlAdded = false;

                        // A per-value Reset button (-1) is added only if a reset value id exists
                        // with the same property key.
                        var resetProperty = _valueIds.Find(v => Convert.ToString(v.property) == PROPERTY_RESET && Convert.ToInt32(v.propertyKey) == propertyKey);
                        if (resetProperty != null)
                        {
                            control = new StatusControl(EControlType.Button);
                            control.Label = "Reset";
                            control.TargetValue = CONTROL_RESET;
                            _hs.AddStatusControlToFeature(_featRefs[key], control);

                            resetControlAdded = true;
                        }

                        // Reset All (0) is offered only for accumulating meters and only if a
                        // reset value id without a property key exists; it is labelled plain Reset
                        // when no per-value reset was added, e.g. a water meter with only a global
                        // reset shows a single Reset button.
                        if (IsAccumulatedType(meterType, scale))
                        {
                            var resetAllProperty = _valueIds.Find(v => Convert.ToString(v.property) == PROPERTY_RESET && v.propertyKey == null);
                            if (resetAllProperty != null)
                            {
                                control = new StatusControl(EControlType.Button);
                                control.Label = resetControlAdded ? "Reset All" : "Reset";
                                control.TargetValue = CONTROL_RESET_ALL;
                                _hs.AddStatusControlToFeature(_featRefs[key], control);
                            }
                        }

                        var type = 0;
                        var typeSub = 0;
                        // Type and subtype stay 0 unless an electric scale or a heating or cooling
                        // kWh scale is matched below.
                        switch (meterType)
                        {
                            case EMeterType.Electric:
                                switch ((EMeterElectricScale)scale)
                                {
                                    case EMeterElectricScale.kWh:
                                        type = 256;
                                        typeSub = 4;
                                        break;

                                    case EMeterElectricScale.W:
                                        type = 256;
                                        typeSub = 1;
                                        break;

                                    case EMeterElectricScale.A:
                                        type = 256;
                                        typeSub = 2;
                                        break;

                                    case EMeterElectricScale.V:
                                        type = 256;
                                        typeSub = 3;
                                        break;
                                }
                                break;

                            case EMeterType.Heating:
                            case EMeterType.Cooling:
                                if (scale == (int)EMeterHeatingCoolingScale.kWh)
                                {
                                    type = 256;
                                    typeSub = 4;
                                }
                                break;
                        }

                        _featRefs[key].SetDeviceType((EApiType)513, type, typeSub, "", CommandClassName);

                        _featRefs[key].SetDeviceVersion(Assembly.GetEntryAssembly().GetName().Version);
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
            return _featRefs.Values.ToList();
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            // The key is rebuilt from the update's property and property key as text; an integer
            // key 2 gives value-2, the same key CreateUpdateHsFeatures builds.
            var property = Convert.ToString(vu.property);
            var propertyKey = Convert.ToString(vu.propertyKey);
            string key = $"{property}-{propertyKey}";

            if (_featRefs.ContainsKey(key) && _featRefs[key] > 0)
            {
                // The feature always receives the raw reading; the energy logic below only adds
                // records.
                var value = Convert.ToDouble(vu.NewValue);

                _hs.UpdateFeatureValueByRef(_featRefs[key], value);

                // Get metadata for accumulated values so that energy data entries can be generated
                int meterMin = int.MinValue, meterMax = int.MaxValue;
                string unit = "";
                string label = property;
                EMeterType meterType = EMeterType.Electric;
                int scale = -1;
                EMeterRateType rateType = EMeterRateType.Unknown;

                // Metadata is read on each update to learn meter type, scale and rate type; if it
                // is missing, the Electric default with scale -1 does not match kWh and no energy
                // record is made.
                GetValueMetada(vu, ref label, ref meterMin, ref meterMax, ref unit, ref meterType, ref scale, ref rateType);

                if (meterType == EMeterType.Electric && scale == (int)EMeterElectricScale.kWh)
                {
                    var dtNow = DateTime.Now;

                    // Generate an energy data entry based on the change in value since last accumulated update
                    if (_latestEnergyUpdate.ContainsKey(key) && _latestEnergyUpdate[key].DateTime != DateTime.MinValue)
                    {
                        // Skip this update if negative or if the value appears to be bad
                        if (Math.Abs(value) >= Math.Abs(_latestEnergyUpdate[key].Value))
                        {
                            var delta = value - _latestEnergyUpdate[key].Value;
                            // Rises of 20 kWh or more between two readings are discarded. Example:
                            // previous 152.4 and new 152.9 give delta 0.5, recorded as consumed,
                            // or as produced when the rate type is Produced, spanning from the
                            // previous reading's time to now.
                            if (Math.Abs(delta) < 20)
                            {
                                EnergyData energyData = new EnergyData(rateType == EMeterRateType.Produced ?
                                    HomeSeer.PluginSdk.Constants.enumEnergyDirection.Produced : HomeSeer.PluginSdk.Constants.enumEnergyDirection.Consumed);
                                energyData.Amount_Start = _latestEnergyUpdate[key].DateTime;
                                energyData.Amount_End = DateTime.Now;
                                energyData.Amount = delta;
                                energyData.dvRef = _featRefs[key];
                                bool retEnergyAdd = _hs.Energy_AddData(energyData.dvRef, energyData);
                                if (!retEnergyAdd)
                                {
                                    Logger.LogWarning(
                                        $"{DeviceMapping.FullName}: Failed to add energy data received for feature {energyData.dvRef} to HomeSeer.");
                                }
                                else
                                {
                                    Logger.LogDebug($"{DeviceMapping.FullName}: adding energy data for feature {_featRefs[key]} to HomeSeer: " +
                                        $"amount={delta}kWh, start={energyData.Amount_Start}, end={energyData.Amount_End}");
                                }
                            }
                            else
                            {
                                Logger.LogDebug($"{DeviceMapping.FullName}: skipping energy data report for feature {_featRefs[key]} because of bad data {delta} kWh.");
                            }
                        }
                        else
                        {
                            Logger.LogDebug($"{DeviceMapping.FullName}: skipping energy data report for feature {_featRefs[key]} because a reset probably occured.");
                        }
                    }

                    // The baseline moves to this reading even when the record was skipped, so
                    // after a reset the next delta counts from the new low value.
                    _latestEnergyUpdate[key] = new EnergyUpdate { DateTime = dtNow, Value = value };
                }
            }
        }

        public override Tuple<ValueID, object> GetCommandValue(HomeSeer.PluginSdk.Devices.Controls.ControlEvent cc)
        {
            // Only the two reset buttons map to a Z-Wave command; any other control value returns
            // null.
            if (cc.ControlValue != CONTROL_RESET && cc.ControlValue != CONTROL_RESET_ALL)
            {
                return null;
            }

            var propertyKey = cc.TargetRef.GetExtraData("property_key");
            // Reset applies only to features built from the value property.
            if (cc.TargetRef.GetExtraData("property") != PROPERTY_VALUE)
            {
                return null;
            }

            // Both kinds of reset write true to the reset property.
            var value = (object)true;

            var id = new ValueID();
            id.property = PROPERTY_RESET;

            // For a per-value reset the property key is the feature's own key as an integer; for
            // Reset All it stays unset, matching the reset value id without a key that made the
            // button appear.
            if (cc.ControlValue == CONTROL_RESET)   // Asking for reset of specific feature
            {
                int propertyKeyValue = Convert.ToInt32(propertyKey);
                id.propertyKey = propertyKeyValue;
            }

            id.endpoint = _endpoint.index;
            id.commandClass = _cc.id;

            return Tuple.Create(id, value);
        }

        public override ValueID GetValueIdForPolling(int featRef)
        {
            foreach (var kvp in _featRefs)
            {
                if (kvp.Value == featRef)
                {
                    // Splits at the last hyphen, so value-2 gives property value and key 2; the
                    // part after it must parse as an integer or Convert.ToInt32 throws.
                    var property = kvp.Key.Substring(0, kvp.Key.LastIndexOf('-'));
                    var propertyKey = Convert.ToInt32(kvp.Key.Substring(kvp.Key.LastIndexOf('-') + 1));

                    return new ValueID
                    {
                        commandClass = _cc.id,
                        endpoint = _endpoint.index,
                        property = property,
                        propertyKey = propertyKey
                    };
                }
            }

            // A ref not held by this mapping gives null.
            return null;
        }

        private string GetImage(EMeterType meterType)
        {
            // Heating and cooling share the electricity image; gas and unlisted types get the
            // no-status image.
            switch (meterType)
            {
                case EMeterType.Electric:
                case EMeterType.Heating:
                case EMeterType.Cooling:
                    return "images/HomeSeer/status/electricity.gif";

                case EMeterType.Water:
                    return "images/HomeSeer/status/water.gif";

                case EMeterType.Gas:
                default:
                    return "images/HomeSeer/status/nostatus.gif";
            }
        }

        /// <summary>
        /// Decides whether a meter counts up over time, which gates the Reset All button in
        /// CreateUpdateHsFeatures.
        /// </summary>
        private bool IsAccumulatedType(EMeterType meterType, int scale)
        {
            switch (meterType)
            {
                // Electric meters accumulate only for kWh, kVAh, pulse count and kVarh; other
                // electric scales such as W, A and V fall through to false.
                case EMeterType.Electric:
                    {
                        var electricScale = (EMeterElectricScale)scale;
                        if (electricScale == EMeterElectricScale.kWh
                                || electricScale == EMeterElectricScale.kVAh
                                || electricScale == EMeterElectricScale.PulseCount
                                || electricScale == EMeterElectricScale.kVarh)
                        {
                            return true;
                        }
                    }
                    break;

                // Cooling, gas, heating and water meters count as accumulating whatever their
                // scale.
                case EMeterType.Cooling:
                case EMeterType.Gas:
                case EMeterType.Heating:
                case EMeterType.Water:
                    return true;

                default:
                    return false;
            }

            return false;
        }
    }
}
