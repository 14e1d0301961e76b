/*
 * Maps the humidity-control "setpoint" values of one Z-Wave endpoint onto HomeSeer features, one
 * feature per property key. The constructor rebuilds a "property-propertyKey" to feature-ref map
 * from extra data stored on the device's existing features. CreateUpdateHsFeatures creates any
 * missing features and rebuilds their controls and graphics when needed. HandleValueUpdate pushes
 * incoming Z-Wave values into the mapped feature, GetCommandValue turns a HomeSeer control event
 * into a ValueID and value to send, and GetValueIdForPolling splits a map key back into a ValueID;
 * all of them share _featRefs.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingHumidityControlSetpoint : FeatureMappingBase
    {
        /// <summary>
        /// Numeric values matter: CreateUpdateHsFeatures casts the property key to this type, and
        /// GetValueMetada may replace it with the metadata's ccSpecific "setpointType" byte.
        /// </summary>
        public enum EHumidityControlSetpointType
        {
            NA = 0,
            Humidifier = 1,
            Dehumidifier = 2,
            Auto = 3
        }

        /// <summary>
        /// Button target values lie outside the default 0–100 range, so GetCommandValue can tell a
        /// "-" or "+" press apart from a level picked in the dropdown.
        /// </summary>
        private const int CTRL_VALUE_MINUS = 1000;
        private const int CTRL_VALUE_PLUS = 1001;
        /// <summary>
        /// Key is "property-propertyKey", for example "setpoint-1"; the value is the HomeSeer
        /// feature ref.
        /// </summary>
        private Dictionary<string, int> _featRefs;

        private const string PROPERTY_SETPOINT = "setpoint";
        private const string PROPERTY_SETPOINT_SCALE = "setpointScale";

        public FeatureMappingHumidityControlSetpoint(HsDevice dev,
            NetworkController network, ZWaveNode node, Endpoint endpoint,
            CommandClass cc, List<ValueID> valueIds)
            : base(network, node, endpoint, cc, valueIds)
        {
            var feats = FindAllHsFeature(dev);
            _featRefs = new Dictionary<string, int>();
            foreach (var f in feats)
            {
                string prop = Utils.GetExtraData(f, "property");
                string propKey = Utils.GetExtraData(f, "property_key");
                // The key is built the same way as in CreateUpdateHsFeatures and
                // HandleValueUpdate; if two features share a key, the later one overwrites the
                // earlier.
                _featRefs[prop + "-" + propKey] = f.Ref;
            }
        }

        /// <summary>
        /// Each ref argument is overwritten only when the cached metadata supplies that field, so
        /// the caller's defaults survive missing fields; any exception is logged and swallowed, and
        /// the defaults that were not yet replaced stay in place.
        /// </summary>
        private void GetValueMetada(ValueID vid,
            ref string label, ref string unit, ref EHumidityControlSetpointType setpointType, ref int min, ref int max)
        {
            try
            {
                ValueMetadata md = _node.GetValueMetadataFromCache(vid, 20);
                if (md != null)
                {
                    if (!string.IsNullOrEmpty(md.label))
                        label = md.label;
                    if (!string.IsNullOrEmpty(md.unit))
                        unit = md.unit;
                    if (md.min.HasValue)
                        min = md.min.Value;
                    if (md.max.HasValue)
                        max = md.max.Value;

                    // A ccSpecific value outside 0–3 becomes an unnamed enum value; one that does
                    // not fit in a byte throws and is caught below.
                    if (md.ccSpecific != null && md.ccSpecific.ContainsKey("setpointType"))
                        setpointType = (EHumidityControlSetpointType)Convert.ToByte(md.ccSpecific["setpointType"]);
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
                    string prop = Convert.ToString(vid.property);
                    // Only "setpoint" values get features; others such as "setpointScale" are
                    // skipped.
                    if (prop != PROPERTY_SETPOINT)
                        continue;

                    int propKey = Convert.ToInt32(vid.propertyKey);
                    string key = string.Format("{0}-{1}", prop, propKey);

                    //Value Metadata
                    string label = prop; string unit = ""; EHumidityControlSetpointType setpointType = (EHumidityControlSetpointType)propKey;
                    // These defaults (label = property name, range 0–100, no unit) apply whenever
                    // the metadata lacks the field.
                    int min = 0; int max = 100;
                    GetValueMetada(vid, ref label, ref unit, ref setpointType, ref min, ref max);

                    // A feature is created when no ref is mapped or the mapped ref no longer
                    // exists in HomeSeer; its initial value comes from the cache, or 0 if nothing
                    // is cached.
                    if (!_featRefs.ContainsKey(key) || !_hs.DoesRefExist(_featRefs[key]))
                    {
                        double value = _node.GetValueFromCache<double>(vid, 2).GetValueOrDefault();
                        _featRefs[key] = CreateHsFeature(dev, label, value, prop, propKey.ToString());
                    }

                    Version ver = Utils.GetDeviceVersion(_featRefs[key]);
                    // Controls are rebuilt only for a feature with no stored version, with a
                    // version older than the entry assembly, or when forced; the version stamped
                    // at the end makes later runs skip this block.
                    if (ver == null || ver < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                    {
                        // Clearing first keeps repeated rebuilds from stacking duplicate controls
                        // and graphics.
                        _hs.ClearStatusControlsByRef(_featRefs[key]);
                        _hs.ClearStatusGraphicsByRef(_featRefs[key]);

                        var range = new ValueRange(min, max);
                        range.Suffix = unit;
                        range.DecimalPlaces = 0;

                        var control = new StatusControl(EControlType.ValueRangeDropDown);
                        control.IsRange = true;
                        control.TargetRange = range;
                        // The dropdown spans two columns of row 1, and the "-" and "+" buttons
                        // follow in columns 3 and 4.
                        control.Location = new ControlLocation(1, 1, 2);
                        _hs.AddStatusControlToFeature(_featRefs[key], control);

                        // Minus decrement button
                        control = new StatusControl(EControlType.Button);
                        control.TargetValue = CTRL_VALUE_MINUS;
                        control.Label = "-";
                        control.ControlUse = EControlUse.DecrementValue;
                        control.IsInvalidStatusTarget = true;
                        control.Location = new ControlLocation(1, 3, 1);
                        _hs.AddStatusControlToFeature(_featRefs[key], control);

                        // Plus increment button
                        control = new StatusControl(EControlType.Button);
                        control.TargetValue = CTRL_VALUE_PLUS;
                        control.Label = "+";
                        control.ControlUse = EControlUse.IncrementValue;
                        control.IsInvalidStatusTarget = true;
                        control.Location = new ControlLocation(1, 4, 1);
                        _hs.AddStatusControlToFeature(_featRefs[key], control);

                        var graphic = new StatusGraphic("images/HomeSeer/status/water.gif", range.Min, range.Max);
                        graphic.TargetRange = range;
                        _hs.AddStatusGraphicToFeature(_featRefs[key], graphic);

                        int subType = 0; int misc = 0;
                        Utils.SetDeviceType(_featRefs[key],
                            EApiType.Feature, subType, misc, "", CommandClassName);
                        Utils.SetDeviceVersion(_featRefs[key], Assembly.GetEntryAssembly().GetName().Version);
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

        /// <summary>
        /// The key is rebuilt from the event, for example propertyKey 1 gives "setpoint-1". Updates
        /// for unmapped keys or refs that are not positive are ignored.
        /// </summary>
        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            string prop = Convert.ToString(vu.property);
            string propKey = Convert.ToString(vu.propertyKey);
            string key = prop + "-" + propKey;
            if (!_featRefs.ContainsKey(key) || _featRefs[key] <= 0)
                return;

            // A NewValue that cannot convert to double throws to the caller.
            double value = Convert.ToDouble(vu.NewValue);
            _hs.UpdateFeatureValueByRef(_featRefs[key], value);
        }

        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            // Property and key are read from the extra data written when the feature was created.
            string prop = Utils.GetExtraData(cc.TargetRef, "property");
            int propKey = Convert.ToInt32(Utils.GetExtraData(cc.TargetRef, "property_key"));

            double value = cc.ControlValue;
            // Worked example: with a feature value of 45, "+" (1001) yields 46 and "-" (1000)
            // yields 44; the result is not limited to the metadata min/max.
            if (cc.ControlValue == CTRL_VALUE_MINUS || cc.ControlValue == CTRL_VALUE_PLUS)
            {
                HsFeature fs = _hs.GetFeatureByRef(cc.TargetRef);
                double step = 1;
                if (cc.ControlValue == CTRL_VALUE_MINUS)
                    step *= -1;
                value = fs.Value + step;
            }

            return Tuple.Create(new ValueID(){
                    property = prop,
                    propertyKey = propKey,
                    endpoint = _endpoint.index,
                    commandClass = _cc.id,
                }, (object)value);
        }

        /// <summary>
        /// Linear search by ref. The key is split at its last '-', so "setpoint-2" gives property
        /// "setpoint" and key 2. Returns null when the ref is not mapped.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            foreach (var kv in _featRefs)
            {
                if (kv.Value == featRef)
                {
                    string property = kv.Key.Substring(0, kv.Key.LastIndexOf('-'));
                    int propKey = Convert.ToInt32(kv.Key.Substring(kv.Key.LastIndexOf('-') + 1));
                    return new ValueID()
                    {
                        commandClass = _cc.id,
                        endpoint = _endpoint.index,
                        property = property,
                        propertyKey = propKey,
                    };
                }
            }
            return null;
        }
    }
}
