/*
 * Maps a window covering command class to HomeSeer features, with one feature for each property
 * key that has a currentValue. The constructor groups value IDs by property key and then by
 * property name, and it recovers existing feature refs by their stored property_key.
 * CreateUpdateHsFeatures adds close/open/stop buttons, a 0–99 slider for odd parameter numbers,
 * and status graphics chosen by slat orientation. Only currentValue updates reach the feature.
 * Commands go to levelChangeDown, levelChangeUp or targetValue in the same property-key group, and
 * polling reads that group's currentValue.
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
    class FeatureMappingWindowCovering : FeatureMappingBase
    {
        /// <summary>
        /// Negative button values cannot be confused with slider positions, which run from 0 to 99.
        /// </summary>
        const int CTRL_VALUE_DOWN = -1;
        const int CTRL_VALUE_UP = -2;
        const int CTRL_VALUE_STOP = -3;

        const string PROPERTY_CURRENT_VALUE = "currentValue";
        const string PROPERTY_TARGET_VALUE = "targetValue";
        const string PROPERTY_DURATION = "duration";
        const string PROPERTY_LEVEL_CHANGE_DOWN = "levelChangeDown";
        const string PROPERTY_LEVEL_CHANGE_UP = "levelChangeUp";

        Dictionary<string, int> _featRefs;
        /// <summary>
        /// Outer key is the property key as a string and inner key is the property name. For
        /// example, key "13" may hold currentValue, targetValue, levelChangeUp and levelChangeDown.
        /// </summary>
        Dictionary<string, Dictionary<string, ValueID>> _valueIdsByPropertyKeys;

        public FeatureMappingWindowCovering(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) 
        : base(network, node, endpoint, cc, valueIds)
        {
            _valueIdsByPropertyKeys = new Dictionary<string, Dictionary<string, ValueID>>();
            foreach (var vid in _valueIds)
            {
                var propertyKey = Convert.ToString(vid.propertyKey);
                var property = Convert.ToString(vid.property);

                if (!_valueIdsByPropertyKeys.ContainsKey(propertyKey))
                {
                    _valueIdsByPropertyKeys[propertyKey] = new Dictionary<string, ValueID>();
                }

                // If two value IDs share both property key and property, the later one replaces
                // the earlier.
                _valueIdsByPropertyKeys[propertyKey][property] = vid;
            }

            // Find existing features.
            var featList = FindAllHsFeature(dev);

            _featRefs = new Dictionary<string, int>();
            foreach (var feat in featList)
            {
                string property_key = Utils.GetExtraData(feat, "property_key");
                // Refs are keyed by property key alone, because each key has a single feature
                // built on its currentValue.
                _featRefs[property_key] = feat.Ref;
            }
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            // Create or update one feature per property key
            foreach (var kv in _valueIdsByPropertyKeys)
            {
                try
                {
                    string propertyKey = kv.Key;

                    // Confirm this contains currentValue
                    if(!kv.Value.ContainsKey(PROPERTY_CURRENT_VALUE))
                    {
                        // Skip
                        continue;
                    }

                    if (!_featRefs.ContainsKey(propertyKey) || !_hs.DoesRefExist(_featRefs[propertyKey]))
                    {
                        // Create feature for new device as well as legacy devices that don't already have a feature.
                        _featRefs[propertyKey] = CreateHsFeature(dev, "Window Covering", 0, PROPERTY_CURRENT_VALUE, propertyKey);
                    }

                    var featVersion = Utils.GetDeviceVersion(_featRefs[propertyKey]);
                    // As in other mappings, controls are rebuilt only for an unversioned or older
                    // feature, or on forceUpdate.
                    if ((featVersion == null || featVersion < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
                    {
                        _hs.ClearStatusControlsByRef(_featRefs[propertyKey]);
                        _hs.ClearStatusGraphicsByRef(_featRefs[propertyKey]);

                        StatusControl sc;
                        StatusGraphic sg;

                        // Custom label and up/down based on the property key
                        string upLabel = "Open";
                        string downLabel = "Close";
                        string stopLabel = "Stop";

                        // The property key is parsed as an integer parameter number; a non-numeric
                        // key throws, and the catch below logs it and skips the controls for this
                        // key.
                        var windowProp = (EWindowCoveringParameter)Convert.ToInt32(propertyKey);
                        if (windowProp == EWindowCoveringParameter.VerticalSlatsAngle ||
                            windowProp == EWindowCoveringParameter.VerticalSlatsAngleNoPos)
                        {
                            upLabel = "Change Tilt Left Inside";
                            downLabel = "Change Tilt Right Inside";
                        }
                        else if (windowProp == EWindowCoveringParameter.HorizontalSlatsAngle ||
                            windowProp == EWindowCoveringParameter.HorizontalSlatsAngleNoPos)
                        {
                            upLabel = "Change Tilt Down Inside";
                            downLabel = "Change Tilt Up Inside";
                        }

                        // Add controls for "Open/Close/Stop"        
                        sc = new StatusControl(EControlType.Button);
                        // Close sends -1 and Open sends -2; GetCommandValue turns these into
                        // levelChangeDown and levelChangeUp.
                        sc.Label = downLabel;
                        sc.TargetValue = CTRL_VALUE_DOWN;
                        sc.ControlUse = EControlUse.OnAlternate;
                        _hs.AddStatusControlToFeature(_featRefs[propertyKey], sc);

                        sc = new StatusControl(EControlType.Button);
                        sc.Label = upLabel;
                        sc.TargetValue = CTRL_VALUE_UP;
                        sc.ControlUse = EControlUse.On;
                        _hs.AddStatusControlToFeature(_featRefs[propertyKey], sc);

                        sc = new StatusControl(EControlType.Button);
                        sc.Label = stopLabel;
                        sc.TargetValue = CTRL_VALUE_STOP;
                        sc.ControlUse = EControlUse.Off;
                        _hs.AddStatusControlToFeature(_featRefs[propertyKey], sc);

                        // Odd parameter numbers get a position slider, e.g. 13 % 2 == 1 gets one
                        // and 12 does not.
                        if ((int)windowProp % 2 == 1)
                        {
                            // Offsetable parameter, add control for 0-99
                            var tr = new ValueRange(0, 99);
                            tr.Suffix = "%";
                            sc = new StatusControl(EControlType.ValueRangeSlider);
                            sc.IsRange = true;
                            sc.TargetRange = tr;
                            sc.ControlUse = EControlUse.Dim;
                            _hs.AddStatusControlToFeature(_featRefs[propertyKey], sc);
                        }

                        // Add status graphics
                        if (windowProp == EWindowCoveringParameter.VerticalSlatsAngle ||
                            windowProp == EWindowCoveringParameter.VerticalSlatsAngleNoPos)
                        {
                            // Vertical blinds: left open, right open
                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Closed.png", 0, "Closed (right inside)");
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Partially-Open.png", 1, 49);
                            sg.Label = "Partially Open (right inside)";
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Open.png", 50, "Open");
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Partially-Open.png", 51, 98);
                            sg.Label = "Partially Open (left inside)";
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Closed.png", 99, "Closed (left inside)");
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);
                        }
                        else if (windowProp == EWindowCoveringParameter.HorizontalSlatsAngle ||
                            windowProp == EWindowCoveringParameter.HorizontalSlatsAngleNoPos)
                        {
                            // Horizontal blinds: up open, down open
                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Closed.png", 0, "Closed (up inside)");
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Partially-Open.png", 1, 49);
                            sg.Label = "Partially Open (up inside)";
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Open.png", 50, "Open");
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Partially-Open.png", 51, 98);
                            sg.Label = "Partially Open (down inside)";
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Closed.png", 99, "Closed (down inside)");
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                        }
                        else
                        {
                            // Plain window and others: close open
                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Closed.png", 0, "Closed");
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Partially-Open.png", 1, 98);
                            // The prefix and suffix make a value show as, for example, "Partially
                            // Open 45%".
                            sg.TargetRange.Prefix = "Partially Open ";
                            sg.TargetRange.Suffix = "%";
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                            sg = new StatusGraphic("images/HomeSeer/status/Shades-Open.png", 99, "Open");
                            _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);
                        }

                        _hs.UpdatePropertyByRef(_featRefs[propertyKey], EProperty.FeatureDisplayType, EFeatureDisplayType.Important);


                        // Update devive/feature type codes
                        int apiType = 0;
                        int subType = 0;
                        Utils.SetDeviceType(_featRefs[propertyKey],
                            EApiType.Feature,
                            apiType,
                            subType,
                            "",                      
                            CommandClassName);

                        // Set device version to current build.
                        Utils.SetDeviceVersion(_featRefs[propertyKey], Assembly.GetEntryAssembly().GetName().Version);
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
            var propertyKey = Convert.ToString(vu.propertyKey);
            
            // Reports of targetValue, duration or level change for the same key are ignored, so
            // the feature only ever shows the reported position.
            if (_featRefs.ContainsKey(propertyKey) && _featRefs[propertyKey] > 0 && Convert.ToString(vu.property) == PROPERTY_CURRENT_VALUE)
            {
                var val = Convert.ToDouble(vu.NewValue);
                _hs.UpdateFeatureValueByRef(_featRefs[propertyKey], val);
            }
        }

        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            // Discard anything except currentValue for now
            if (Utils.GetExtraData(cc.TargetRef, "property") != PROPERTY_CURRENT_VALUE)
            {
                return null;
            }

            var propertyKey = Utils.GetExtraData(cc.TargetRef, "property_key");
            if(_valueIdsByPropertyKeys.ContainsKey(propertyKey))
            {
                // Handle up/ down / stop
                if (cc.ControlValue == CTRL_VALUE_DOWN || cc.ControlValue == CTRL_VALUE_UP || cc.ControlValue == CTRL_VALUE_STOP)
                {
                    ValueID vid;
                    object val;

                    // Stop uses levelChangeUp with false, while Close and Open send true to
                    // levelChangeDown or levelChangeUp. For example, Close gives (levelChangeDown,
                    // true) and Stop gives (levelChangeUp, false). The group must contain the
                    // chosen levelChange property.
                    vid = _valueIdsByPropertyKeys[propertyKey][cc.ControlValue == CTRL_VALUE_DOWN ? PROPERTY_LEVEL_CHANGE_DOWN : PROPERTY_LEVEL_CHANGE_UP];

                    bool isStart = !(cc.ControlValue == CTRL_VALUE_STOP);
                    val = isStart;

                    return Tuple.Create(vid, val);
                }
                else
                {
                    // Handle position update
                    if(cc.ControlValue >= 0 && cc.ControlValue <= 99)
                    {
                        // The slider value is sent as-is to targetValue, since both use the 0–99
                        // scale.
                        return Tuple.Create(_valueIdsByPropertyKeys[propertyKey][PROPERTY_TARGET_VALUE], cc.ControlValue as object);
                    }
                }
            }

            return null;
        }

        public override ValueID GetValueIdForPolling(int featRef)
        {
            // Only using currentValue for polling, so return that.
            foreach (var kv in _featRefs)
            {
                // Returns the currentValue ID of the first group whose ref matches, or null if the
                // ref is unknown or the group has no currentValue.
                if (kv.Value == featRef && _valueIdsByPropertyKeys.ContainsKey(kv.Key) && _valueIdsByPropertyKeys[kv.Key].ContainsKey(PROPERTY_CURRENT_VALUE))
                {
                    return _valueIdsByPropertyKeys[kv.Key][PROPERTY_CURRENT_VALUE];
                }
            }
            return null;
        }
    }
}
