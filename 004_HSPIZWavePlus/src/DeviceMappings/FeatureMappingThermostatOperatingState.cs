/*
 * Shows a Z-Wave thermostat operating state in one HomeSeer feature referenced by _featRef. The
 * constructor finds an existing "state" feature. CreateUpdateHsFeatures adopts a legacy feature or
 * creates one, then rebuilds its status images from the cached state list. HandleValueUpdate
 * copies each new "state" value into it. Only graphics are added, with no buttons, and the icon is
 * chosen from the numeric state value.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Devices.Identification;
using ZWaveJS.NET;

using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.DeviceMappings
{
    class FeatureMappingThermostatOperatingState : FeatureMappingBase
    {
        private const String PROPERTY_STATE = "state";
        /// <summary>
        /// HomeSeer reference of the operating-state feature; 0 until one is found or created.
        /// </summary>
        private int _featRef;
        public FeatureMappingThermostatOperatingState(HomeSeer.PluginSdk.Devices.HsDevice dev,
            NetworkController network, ZWaveJS.NET.ZWaveNode node,
            ZWaveJS.NET.Endpoint endpoint, ZWaveJS.NET.CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            // A missing feature for "state" yields 0, which tells CreateUpdateHsFeatures to create
            // one.
            _featRef = FindHsFeature(dev, PROPERTY_STATE)?.Ref ?? 0;
        }
        /// <summary>
        /// Overwrites the caller's label and states only with non-empty cached values; on a missing
        /// cache entry or an exception they keep their defaults, and a null states list later skips
        /// the rebuild.
        /// </summary>
        private void GetValueMetada(ValueID vid, ref String label, ref Dictionary<String, string> states)
        {
            try
            {           
                ValueMetadata md = _node.GetValueMetadataFromCache(vid);

                if(md != null)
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

                    if (prop == PROPERTY_STATE)
                    {
                        String label = "";
                        Dictionary<String, string> states = null;

                        GetValueMetada(valueId, ref label, ref states);

                        if (updateLegacyDev == true)
                        {
                            // A positive reference from UpdateLegacyHsFeature replaces the current
                            // one.
                            int ret = UpdateLegacyHsFeature(dev, "Operating State", PROPERTY_STATE);

                            if (ret > 0)
                            {
                                _featRef = ret;
                            }
                        }

                        // Creates the feature when none is known or the stored reference was
                        // removed from HomeSeer, starting from the cached state, or 0 when the
                        // cache returns null.
                        if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                        {
                            double val = _node.GetValueFromCache<double>(valueId) ?? 0;
                            _featRef = CreateHsFeature(dev, "Operating State", val, PROPERTY_STATE);
                        }

                        Version curVer = _featRef.GetDeviceVersion();

                        // The rebuild needs a state list, plus either a stored version that is
                        // missing or older than the entry assembly's, or forceUpdate.
                        if (states != null && ((curVer == null || curVer < System.Reflection.Assembly.GetEntryAssembly().GetName().Version) || forceUpdate == true))
                        {
                            // Existing controls are cleared too, but only graphics are added back.
                            _hs.ClearStatusControlsByRef(_featRef);
                            _hs.ClearStatusGraphicsByRef(_featRef);

                            if (states != null)
                            {
                                foreach (var item in states)
                                {
                                    String stateLabel = item.Value;
                                    // Non-numeric keys throw; the catch logs the error, and the
                                    // unstamped version makes the next call retry.
                                    double stateValue = Convert.ToDouble(item.Key);

                                    var stateGraphic = new HomeSeer.PluginSdk.Devices.StatusGraphic(GetImage(stateValue), stateValue, stateLabel);
                                    _hs.AddStatusGraphicToFeature(_featRef, stateGraphic);
                                }
                            }

                            int type = 16;
                            int subType = 6;
                            _featRef.SetDeviceType(EApiType.kAPITypeZWave, type, subType, "", CommandClassName);
                            // Once stamped with the running version, later calls skip the rebuild
                            // unless forced or until the entry assembly version increases.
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

                if (prop == PROPERTY_STATE)
                {
                    double val = Convert.ToDouble(vu.NewValue);
                    _hs.UpdateFeatureValueByRef(_featRef, val);
                }
            }
        }

        /// <summary>
        /// Returns the "state" value ID only for this mapping's own feature and null for any other
        /// reference.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            if (featRef == _featRef)
            {
                return new ValueID()
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_STATE,
                };
            }

            return null;
        }

        /// <summary>
        /// Example: 0 shows the idle icon, 1 heating, 2 cooling and 3 fan only; any other value,
        /// such as 4, shows the no-status icon.
        /// </summary>
        private String GetImage(double value)
        {
            if (value == 0)
            {
                return "images/HomeSeer/status/idle.png";
            }
            else if (value == 1)
            {
                return "images/HomeSeer/status/heating.png";
            }
            else if (value == 2)
            {
                return "images/HomeSeer/status/cooling.png";
            }
            else if (value == 3)
            {
                return "images/HomeSeer/status/fanonly.png";
            }

            return "images/HomeSeer/status/nostatus.gif";
        }
    }
}
