/*
 * Maps a Z-Wave thermostat fan-mode value onto a single HomeSeer feature whose reference is kept
 * in _featRef. The constructor recovers a feature the device already has. CreateUpdateHsFeatures
 * adopts a legacy feature or creates a new one, then rebuilds its buttons and status images from
 * the node's cached state list. Afterwards, HandleValueUpdate pushes new "mode" values into that
 * feature. GetCommandValue turns a pressed button back into a write to the same "mode" value, and
 * GetValueIdForPolling resolves a poll of the feature to that value.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Devices.Identification;
using ZWaveJS.NET;

using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.DeviceMappings
{
    class FeatureMappingThermostatFanMode : FeatureMappingBase
    {
        private const String PROPERTY_MODE = "mode";
        private const String PROPERTY_OFF = "off";
        /// <summary>
        /// HomeSeer reference of the fan-mode feature; 0 means none has been found or created yet,
        /// and it is only assigned in the constructor and in CreateUpdateHsFeatures.
        /// </summary>
        private int _featRef;
        public FeatureMappingThermostatFanMode(HomeSeer.PluginSdk.Devices.HsDevice dev,
            NetworkController network, ZWaveJS.NET.ZWaveNode node,
            ZWaveJS.NET.Endpoint endpoint, ZWaveJS.NET.CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            // When the device has no feature tied to the "mode" property, the null result becomes
            // 0, so CreateUpdateHsFeatures will create one.
            _featRef = FindHsFeature(dev, PROPERTY_MODE)?.Ref ?? 0;
        }

        /// <summary>
        /// Copies the cached metadata label and state table into the caller's variables,
        /// overwriting them only when the cache has a non-empty label or a non-null state list; on
        /// a missing entry or an exception the caller's defaults stay, so states remains null and
        /// no controls are rebuilt.
        /// </summary>
        private void GetValueMetada(ValueID vid, ref String label, ref Dictionary<String, string> states)
        {
            try
            {
                ValueMetadata md = _node.GetValueMetadataFromCache(vid);

                if (md != null)
                {
                    if (!String.IsNullOrEmpty(md.label))
                    {
                        label = md.label;
                    }
                    if (md.states != null)
                    {
                        states = md.states;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public override void CreateUpdateHsFeatures(HomeSeer.PluginSdk.Devices.HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            foreach (ValueID valueId in _valueIds)
            {
                try
                {
                    String prop = Convert.ToString(valueId.property);

                    // Only the "mode" value is mapped; every other value ID in the list is
                    // skipped.
                    if (prop == PROPERTY_MODE)
                    {
                        String label = "";
                        Dictionary<String, string> states = null;

                        GetValueMetada(valueId, ref label, ref states);

                        if (updateLegacyDev == true)
                        {
                            // When UpdateLegacyHsFeature returns a positive reference, that
                            // reference is adopted instead of creating a new feature.
                            int ret = UpdateLegacyHsFeature(dev, "Fan Mode", PROPERTY_MODE);

                            if (ret > 0)
                            {
                                _featRef = ret;
                            }
                        }

                        // Also recreates the feature when the stored reference no longer exists in
                        // HomeSeer; the initial value is the cached one, or 0 when the cache
                        // returns null.
                        if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                        {
                            double val = _node.GetValueFromCache<double>(valueId) ?? 0;
                            _featRef = CreateHsFeature(dev, "Fan Mode", val, PROPERTY_MODE);
                        }

                        Version curVer = _featRef.GetDeviceVersion();

                        // Controls are rebuilt only when the node supplied a state list and the
                        // feature has no stored version, has a version older than the running
                        // entry assembly, or forceUpdate is set; without states nothing changes
                        // even when forced.
                        if (states != null && ((curVer == null || curVer < System.Reflection.Assembly.GetEntryAssembly().GetName().Version) || forceUpdate == true))
                        {
                            // Clearing first keeps a rebuild from duplicating buttons and
                            // graphics.
                            _hs.ClearStatusControlsByRef(_featRef);
                            _hs.ClearStatusGraphicsByRef(_featRef);

                            if (states != null)
                            {
                                foreach (var item in states)
                                {
                                    String stateLabel = item.Value;
                                    // State keys are numeric strings; a non-numeric key throws
                                    // here, the catch below logs it, and the version is never
                                    // stamped, so the next call retries the rebuild.
                                    double stateValue = Convert.ToDouble(item.Key);

                                    var stateCtrl = new HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button);
                                    stateCtrl.Label = stateLabel;
                                    stateCtrl.TargetValue = stateValue;
                                    // Example: key "0" gives ThermFanAuto and the auto image, "1"
                                    // gives ThermFanOn and the on image, and "2" gives the on
                                    // image with NotSpecified.
                                    stateCtrl.ControlUse = GetControlUse(stateValue);
                                    _hs.AddStatusControlToFeature(_featRef, stateCtrl);

                                    var stateGraphic = new HomeSeer.PluginSdk.Devices.StatusGraphic(GetImage(stateValue), stateValue, stateLabel);
                                    _hs.AddStatusGraphicToFeature(_featRef, stateGraphic);
                                }
                            }


                            int type = 17;
                            int subType = 4;

                            _featRef.SetDeviceType(EApiType.kAPITypeZWave, type, subType, "", CommandClassName);
                            // Stamping the running version makes later calls skip the rebuild
                            // until the entry assembly version rises or forceUpdate is passed.
                            _featRef.SetDeviceVersion(System.Reflection.Assembly.GetEntryAssembly().GetName().Version);
                        }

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
            List<int> ret = new List<int>();

            if (_featRef > 0)
            {
                ret.Add(_featRef);
            }

            return ret;
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            if (_featRef > 0)
            {
                String prop = Convert.ToString(vu.property);

                if (prop == PROPERTY_MODE)
                {
                    double val = Convert.ToDouble(vu.NewValue);
                    _hs.UpdateFeatureValueByRef(_featRef, val);
                }
            }
        }

        /// <summary>
        /// Every control on this feature maps to the same "mode" value on this endpoint and command
        /// class, and the event's ControlValue is written unchanged.
        /// </summary>
        public override Tuple<ValueID, object> GetCommandValue(HomeSeer.PluginSdk.Devices.Controls.ControlEvent cc)
        {
            ValueID vid = new ValueID() { property = PROPERTY_MODE, endpoint = _endpoint.index, commandClass = _cc.id };
            return Tuple.Create(vid, (object)cc.ControlValue);
        }

        /// <summary>
        /// Resolves a value ID only for this mapping's own feature reference; any other reference
        /// gets null.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            if (featRef == _featRef)
            {
                return new ValueID()
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_MODE,
                };
            }

            return null;
        }

        /// <summary>
        /// Only 0 gets the auto icon; every other state value shows the on icon.
        /// </summary>
        private String GetImage(double value)
        {
            if (value == 0)
            {
                return "images/HomeSeer/status/fan-auto.png";
            }

            return "images/HomeSeer/status/fan-on.png";
        }

        private HomeSeer.PluginSdk.Devices.Controls.EControlUse GetControlUse(double value)
        {
            if (value == 0)
            {
                return HomeSeer.PluginSdk.Devices.Controls.EControlUse.ThermFanAuto;
            }
            else if (value == 1)
            {
                return HomeSeer.PluginSdk.Devices.Controls.EControlUse.ThermFanOn;
            }

            return HomeSeer.PluginSdk.Devices.Controls.EControlUse.NotSpecified;
        }
    }
}
