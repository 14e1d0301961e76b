/*
 * Maps the Indicator values of one Z-Wave endpoint onto HomeSeer features. There is one feature
 * for the "value" property, plus one per integer-named property and property key, keyed
 * "property-propertyKey". The constructor rebuilds both mappings from existing features' extra
 * data. CreateUpdateHsFeatures creates missing features, records each new integer-keyed feature's
 * value type, and rebuilds On/Off controls and graphics when the stored version is outdated or an
 * update is forced. HandleValueUpdate and GetCommandValue translate between HomeSeer and Z-Wave
 * values, mapping "boolean" types to 255/0 and back. GetValueIdForPolling turns a feature ref back
 * into a ValueID.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using ZWaveJS.NET;
using System.Reflection;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingIndicator : FeatureMappingBase
    {
        /// <summary>
        /// Stays 0 until a "value" feature is found or created; the checks elsewhere for a value
        /// above 0 treat 0 as "no feature".
        /// </summary>
        private int _valueV1FeatRef;
        /// <summary>
        /// Only properties that parse as integers are stored here. GetValueIdForPolling depends on
        /// this when it converts the key's first part back to int.
        /// </summary>
        private Dictionary<string, int> _valueV2FeatRefs;    //prop-propkey
        private const string PROPERTY_VALUE_V1 = "value";
        private const string PROPERTY_IDENTIFY = "identify";
        private const string PROPERTY_TIMEOUT = "timeout";

        public FeatureMappingIndicator(HsDevice dev,
            NetworkController network, ZWaveNode node, Endpoint endpoint,
            CommandClass cc, List<ValueID> valueIds)
            : base(network, node, endpoint, cc, valueIds)
        {
            var feats = FindAllHsFeature(dev);

            _valueV2FeatRefs = new Dictionary<string, int>();
            foreach (var f in feats)
            {
                string prop = Utils.GetExtraData(f, "property");
                // Features whose property is neither "value" nor an integer are left unmapped; if
                // several "value" features exist, the last one found wins.
                if (prop == PROPERTY_VALUE_V1)
                {
                    _valueV1FeatRef = f.Ref;
                }
                else if (int.TryParse(prop, out int n))
                {
                    string propKey = Utils.GetExtraData(f, "property_key");
                    _valueV2FeatRefs[prop + "-" + propKey] = f.Ref;
                }
            }
        }

        /// <summary>
        /// Min and max are taken together only when both exist and max exceeds min; otherwise the
        /// caller's 0–255 stays. Writeable is replaced whenever metadata is returned.
        /// </summary>
        private void GetValueMetada(ValueID vid,
            ref string label, ref string type, ref int min, ref int max, ref bool writeable)
        {
            try
            {
                ValueMetadata md = _node.GetValueMetadataFromCache(vid, 20);
                if (md != null)
                {
                    if (!string.IsNullOrEmpty(md.label))
                        label = md.label;
                    if (!string.IsNullOrEmpty(md.type))
                        type = md.type;
                    if (md.max.HasValue && md.min.HasValue && md.max > md.min) //Sanity check
                    {
                        min = md.min.Value; max = md.max.Value;
                    }
                    writeable = md.writeable;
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
                    // Skips every property that is neither "value" nor an integer, such as
                    // "identify" or "timeout".
                    if (prop != PROPERTY_VALUE_V1 && !int.TryParse(prop, out int n))
                        continue;

                    //Value Metadata
                    int min = 0; int max = 255;
                    string label = vid.propertyName; string type = "number";
                    bool writeable = false;
                    GetValueMetada(vid, ref label, ref type, ref min, ref max, ref writeable);

                    int featRef;
                    if (prop == PROPERTY_VALUE_V1)
                    {
                        if (_valueV1FeatRef <= 0 || !_hs.DoesRefExist(_valueV1FeatRef))
                        {
                            // The feature is created with value 0 and an empty property key.
                            _valueV1FeatRef = CreateHsFeature(dev, label.ToTitleCase(), 0, prop, "");
                        }
                        featRef = _valueV1FeatRef;
                    }
                    else
                    {
                        int propKey = Convert.ToInt32(vid.propertyKey);
                        // Property keys 3, 4 and 5 get no feature, so their value updates are
                        // ignored later because no key matches.
                        if (propKey == 3 || propKey == 4 || propKey == 5)
                            continue;
                        string key = string.Format("{0}-{1}", prop, propKey);
                        if (!_valueV2FeatRefs.ContainsKey(key) || !_hs.DoesRefExist(_valueV2FeatRefs[key]))
                        {
                            _valueV2FeatRefs[key] = CreateHsFeature(dev, label.ToTitleCase(), 0, prop, propKey.ToString());
                            // The value type is saved only when the feature is created;
                            // HandleValueUpdate and GetCommandValue read it to decide whether to
                            // use the 0/255 boolean mapping.
                            Utils.SetExtraData(_valueV2FeatRefs[key], "value_type", type);
                        }
                        featRef = _valueV2FeatRefs[key];
                    }

                    // Same rule as above: rebuild only when there is no version, an older version
                    // or forceUpdate, then stamp the current version at the end.
                    Version ver = Utils.GetDeviceVersion(featRef);
                    if (ver == null || ver < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                    {
                        _hs.ClearStatusControlsByRef(featRef);
                        _hs.ClearStatusGraphicsByRef(featRef);

                        StatusGraphic graphic;
                        string on = "On";
                        string off = "Off";

                        // Numeric example with the default range 0–255: Off targets 0, On targets
                        // 255, and the slider and "Level" graphic cover 1–254. Controls are added
                        // only if the value is writeable, but graphics are always added.
                        if (type == "number")
                        {
                            if (writeable)
                            {
                                var control = new StatusControl(EControlType.Button);
                                control.Label = off;
                                control.TargetValue = min;
                                _hs.AddStatusControlToFeature(featRef, control);

                                control = new StatusControl(EControlType.Button);
                                control.Label = on;
                                control.TargetValue = max;
                                _hs.AddStatusControlToFeature(featRef, control);

                                var range = new ValueRange((min + 1), (max - 1));
                                range.Prefix = "Level ";
                                control = new StatusControl(EControlType.ValueRangeSlider);
                                control.IsRange = true;
                                control.TargetRange = range;
                                _hs.AddStatusControlToFeature(featRef, control);
                            }

                            graphic = new StatusGraphic("images/HomeSeer/status/off.gif", min, off);
                            _hs.AddStatusGraphicToFeature(featRef, graphic);
                            graphic = new StatusGraphic("images/HomeSeer/status/dim-50.gif", (min + 1), (max - 1));
                            graphic.TargetRange.Prefix = "Level ";
                            _hs.AddStatusGraphicToFeature(featRef, graphic);
                            graphic = new StatusGraphic("images/HomeSeer/status/on.gif", max, on);
                            _hs.AddStatusGraphicToFeature(featRef, graphic);
                        }
                        else
                        {
                            // Other types, for example "boolean", use a fixed 0/255 pair that
                            // matches the mapping in HandleValueUpdate and GetCommandValue.
                            if (writeable)
                            {
                                var control = new StatusControl(EControlType.Button);
                                control.Label = off;
                                control.TargetValue = 0;
                                _hs.AddStatusControlToFeature(featRef, control);

                                control = new StatusControl(EControlType.Button);
                                control.Label = on;
                                control.TargetValue = 255;
                                _hs.AddStatusControlToFeature(featRef, control);
                            }
                            graphic = new StatusGraphic("images/HomeSeer/status/off.gif", 0, off);
                            _hs.AddStatusGraphicToFeature(featRef, graphic);
                            graphic = new StatusGraphic("images/HomeSeer/status/on.gif", 255, on);
                            _hs.AddStatusGraphicToFeature(featRef, graphic);
                        }

                        int subType = 0; int misc = 0;
                        Utils.SetDeviceType(featRef,
                            EApiType.Feature, subType, misc, "", CommandClassName);
                        Utils.SetDeviceVersion(featRef, Assembly.GetEntryAssembly().GetName().Version);
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogDebug(ex.ToString());
                }
            }
        }

        /// <summary>
        /// The "value" ref is included only when it is above 0.
        /// </summary>
        public override List<int> GetFeatureRefs()
        {
            List<int> featRefs = new List<int>();
            if (_valueV1FeatRef > 0)
                featRefs.Add(_valueV1FeatRef);

            if (_valueV2FeatRefs != null)
                featRefs.AddRange(_valueV2FeatRefs.Values);

            return featRefs;
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            string prop = Convert.ToString(vu.property);
            // A "value" update is written as a double and is dropped when no feature exists.
            if (prop == PROPERTY_VALUE_V1)
            {
                if (_valueV1FeatRef > 0)
                {
                    double value = Convert.ToDouble(vu.NewValue);
                    _hs.UpdateFeatureValueByRef(_valueV1FeatRef, value);
                }
            }
            else if (int.TryParse(prop, out int n))
            {
                string propKey = Convert.ToString(vu.propertyKey);
                string key = prop + "-" + propKey;
                if (_valueV2FeatRefs.ContainsKey(key) && _valueV2FeatRefs[key] > 0)
                {
                    // A boolean true becomes 255 and false becomes 0, so the value lands on the
                    // On/Off graphics.
                    if (Utils.GetExtraData(_valueV2FeatRefs[key], "value_type") == "boolean")
                    {
                        double value = Convert.ToBoolean(vu.NewValue) ? 255 : 0;
                        _hs.UpdateFeatureValueByRef(_valueV2FeatRefs[key], value);
                        return;
                    }

                    // All other types are converted to double; a value that cannot convert throws
                    // to the caller.
                    double value2 = Convert.ToDouble(vu.NewValue);
                    _hs.UpdateFeatureValueByRef(_valueV2FeatRefs[key], value2);
                }
            }
        }

        /// <summary>
        /// Returns null for a feature whose property is neither "value" nor an integer.
        /// </summary>
        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            string prop = Utils.GetExtraData(cc.TargetRef, "property");
            if (prop == PROPERTY_VALUE_V1)
            {
                // The "value" ValueID carries no property key.
                double value = cc.ControlValue;
                return Tuple.Create(new ValueID()
                {
                    property = PROPERTY_VALUE_V1,
                    endpoint = _endpoint.index,
                    commandClass = _cc.id,
                }, (object)value);
            }
            else if (int.TryParse(prop, out int n))
            {
                int propKey = Convert.ToInt32(Utils.GetExtraData(cc.TargetRef, "property_key"));

                object value;
                // For boolean features, only 255 maps to true; every other control value maps to
                // false.
                if (Utils.GetExtraData(cc.TargetRef, "value_type") == "boolean")
                    value = cc.ControlValue == 255 ? true : false;
                else
                    value = cc.ControlValue;

                // The property is sent as an int here, unlike the string "value" above.
                return Tuple.Create(new ValueID()
                {
                    property = Convert.ToInt32(prop),
                    propertyKey = propKey,
                    endpoint = _endpoint.index,
                    commandClass = _cc.id,
                }, (object)value);
            }

            return null;
        }

        public override ValueID GetValueIdForPolling(int featRef)
        {
            // The "value" feature is checked before the integer-keyed map.
            if (featRef == _valueV1FeatRef)
            {
                return new ValueID()
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_VALUE_V1
                };
            }

            foreach (var kv in _valueV2FeatRefs)
            {
                if (kv.Value == featRef)
                {
                    // The key is split at its last '-', so "1-2" gives property 1 and key 2. The
                    // method returns null if no mapping holds the ref.
                    int prop = Convert.ToInt32(kv.Key.Substring(0, kv.Key.LastIndexOf('-')));
                    int propKey = Convert.ToInt32(kv.Key.Substring(kv.Key.LastIndexOf('-') + 1));
                    return new ValueID()
                    {
                        commandClass = _cc.id,
                        endpoint = _endpoint.index,
                        property = prop,
                        propertyKey = propKey
                    };
                }
            }

            return null;
        }
    }
}
