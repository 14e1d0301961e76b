/*
 * Maps a Sound Switch endpoint onto two HomeSeer features: "Play Tone", bound to the toneId value,
 * and "Volume", bound to the defaultVolume value. The constructor picks up existing features by
 * property. CreateUpdateHsFeatures creates the missing features and, when a feature's stored
 * version is older than the running assembly or an update is forced, rebuilds tone buttons from
 * the toneId metadata states and a 0–100% volume slider. Value updates are written to the matching
 * feature, GetCommandValue turns a control event into a value id and value for the target
 * feature's property, and GetValueIdForPolling maps a feature ref back to its property.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.Reflection;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingSoundSwitch : FeatureMappingBase
    {
        private const string PROPERTY_TONE_ID = "toneId";
        private const string PROPERTY_DEFAULT_TONE_ID = "defaultToneId";
        private const string PROPERTY_DEFAULT_VOLUME = "defaultVolume";
        private const string PROPERTY_VOLUME = "volume";

        /// <summary>
        /// 0 means no feature is known; GetFeatureRefs and HandleValueUpdate skip refs of 0 or
        /// below.
        /// </summary>
        private int _toneIdFeatRef;
        private int _defaultVolumeFeatRef;
        public FeatureMappingSoundSwitch(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) : base(network, node, endpoint, cc, valueIds)
        {
            _toneIdFeatRef = FindHsFeature(dev, PROPERTY_TONE_ID, "")?.Ref ?? 0;
            _defaultVolumeFeatRef = FindHsFeature(dev, PROPERTY_DEFAULT_VOLUME, "")?.Ref ?? 0;
        }

        /// <summary>
        /// Builds tone id to name from the toneId value's metadata states, parsing keys as decimal,
        /// so key "3" becomes 3. It returns an empty dictionary when there is no toneId value id,
        /// no metadata or states, or an exception occurs.
        /// </summary>
        private Dictionary<int, string> GetTonesList()
        {
            var list = new Dictionary<int, string>();
            try
            {
                var vid = _valueIds.Find(v => Convert.ToString(v.property) == PROPERTY_TONE_ID);
                if(vid != null)
                {
                    var vmd = _node.GetValueMetadataFromCache(vid);
                    if (vmd != null && vmd.states != null)
                    {
                        foreach(var kv in vmd.states)
                        {
                            list[Convert.ToInt32(kv.Key)] = kv.Value;
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
            return list;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            try
            {
                if (updateLegacyDev)
                {
                    // Only the tone feature is looked up among legacy features; the volume feature
                    // never is.
                    var legacyFeatRef = UpdateLegacyHsFeature(dev, "Play Tone", PROPERTY_TONE_ID, "", -1, -1, -1);
                    if (legacyFeatRef > 0)
                    {
                        _toneIdFeatRef = legacyFeatRef;
                    }
                }

                // A new feature is created when no ref is known or when HomeSeer no longer has it.
                if (_toneIdFeatRef <= 0 || !_hs.DoesRefExist(_toneIdFeatRef))
                {
                    _toneIdFeatRef = CreateHsFeature(dev, "Play Tone", 0, PROPERTY_TONE_ID, "");
                }
                var ver = Utils.GetDeviceVersion(_toneIdFeatRef);
                // Same version gate as the volume feature below: rebuild only when the stored
                // version is missing or older than the entry assembly, or when forced.
                if ((ver == null || ver < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
                {
                    _hs.ClearStatusControlsByRef(_toneIdFeatRef);
                    _hs.ClearStatusGraphicsByRef(_toneIdFeatRef);
                    var toneNames = GetTonesList();
                    // Each tone becomes a button whose target value is the tone id, so pressing it
                    // sends that id through GetCommandValue.
                    foreach(var kv in toneNames)
                    {
                        var control = new StatusControl(EControlType.Button)
                        {
                            Label = kv.Value,
                            TargetValue = kv.Key
                        };
                        _hs.AddStatusControlToFeature(_toneIdFeatRef, control);
                    }
                    //Status graphic for the tone values 0 to 255
                    StatusGraphic toAdd = new StatusGraphic("images/HomeSeer/status/play.png", 0, 255);
                    _hs.AddStatusGraphicToFeature(_toneIdFeatRef, toAdd);

                    // Marks the Play Tone feature as Important for display.
                    _hs.UpdatePropertyByRef(_toneIdFeatRef, EProperty.FeatureDisplayType, EFeatureDisplayType.Important);

                    int devTypeCode = 0;
                    int devSubTypeCode = 0;
                    Utils.SetDeviceType(_toneIdFeatRef, (HomeSeer.PluginSdk.Devices.Identification.EApiType)0x201, devTypeCode, devSubTypeCode, "", CommandClassName);
                    Utils.SetDeviceVersion(_toneIdFeatRef, Assembly.GetEntryAssembly().GetName().Version);
                }

                if (_defaultVolumeFeatRef <= 0 || !_hs.DoesRefExist(_defaultVolumeFeatRef))
                {
                    _defaultVolumeFeatRef = CreateHsFeature(dev, "Volume", 0, PROPERTY_DEFAULT_VOLUME, "");
                }

                var ver2 = Utils.GetDeviceVersion(_defaultVolumeFeatRef);
                if ((ver2 == null || ver2 < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
                {
                    _hs.ClearStatusControlsByRef(_defaultVolumeFeatRef);
                    _hs.ClearStatusGraphicsByRef(_defaultVolumeFeatRef);

                    // Whole percent values from 0 to 100; the same range drives both the slider
                    // and its status graphic.
                    var range = new ValueRange(0, 100);
                    range.Suffix = "%";
                    range.DecimalPlaces = 0;
                    //Volume slider control
                    var control2 = new StatusControl(EControlType.ValueRangeSlider);
                    control2.TargetRange = range;
                    control2.ControlUse = EControlUse.Volume;
                    _hs.AddStatusControlToFeature(_defaultVolumeFeatRef, control2);

                    // One graphic spans the whole range, so every volume value shows the same
                    // image.
                    var graphic2 = new StatusGraphic("images/HomeSeer/status/volumeup.png", range);
                    _hs.AddStatusGraphicToFeature(_defaultVolumeFeatRef, graphic2);

                    int devTypeCode = 0;
                    int devSubTypeCode = 0;
                    Utils.SetDeviceType(_defaultVolumeFeatRef, (HomeSeer.PluginSdk.Devices.Identification.EApiType)0x201, devTypeCode, devSubTypeCode, "", CommandClassName);
                    Utils.SetDeviceVersion(_defaultVolumeFeatRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public override List<int> GetFeatureRefs()
        {
            List<int> refs = new List<int>();
            if(_toneIdFeatRef > 0)
            {
                refs.Add(_toneIdFeatRef);
            }
            if(_defaultVolumeFeatRef > 0)
            {
                refs.Add(_defaultVolumeFeatRef);
            }
            return refs;
        }

        /// <summary>
        /// The tone property is checked first; any other property is ignored.
        /// </summary>
        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            if (_toneIdFeatRef > 0 && Convert.ToString(vu.property) == PROPERTY_TONE_ID)
            {
                var val = Convert.ToDouble(vu.NewValue);
                _hs.UpdateFeatureValueByRef(_toneIdFeatRef, val);
            }
            else if (_defaultVolumeFeatRef > 0 && Convert.ToString(vu.property) == PROPERTY_DEFAULT_VOLUME)
            {
                var val = Convert.ToDouble(vu.NewValue);
                _hs.UpdateFeatureValueByRef(_defaultVolumeFeatRef, val);
            }
        }


        /// <summary>
        /// Reads the property stored on the target feature and passes the control value through
        /// unchanged. For example, the slider at 40 sends defaultVolume 40, and a tone button sends
        /// its tone id. Features with any other property return null.
        /// </summary>
        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            var property = cc.TargetRef.GetExtraData("property");
            if(property == PROPERTY_TONE_ID)
            {
                return Tuple.Create(new ValueID { property = PROPERTY_TONE_ID, endpoint = _endpoint.index, commandClass = _cc.id }, (object)cc.ControlValue);
            }
            else if(property == PROPERTY_DEFAULT_VOLUME)
            {
                return Tuple.Create(new ValueID { property = PROPERTY_DEFAULT_VOLUME, endpoint = _endpoint.index, commandClass = _cc.id }, (object)cc.ControlValue);
            }
            return null;
        }

        /// <summary>
        /// Returns null for refs that belong to neither feature.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            if(featRef == _toneIdFeatRef)
            {
                return new ValueID { commandClass = _cc.id, endpoint = _endpoint.index, property = PROPERTY_TONE_ID };
            }
            else if (featRef == _defaultVolumeFeatRef)
            {
                return new ValueID { commandClass = _cc.id, endpoint = _endpoint.index, property = PROPERTY_DEFAULT_VOLUME };
            }
            return null;
        }
    }
}
