/*
 * Ties a Z-Wave thermostat mode value to one HomeSeer feature kept in _featRef, with a button and
 * a status image for each mode the node reports. The constructor looks up an existing "mode"
 * feature. CreateUpdateHsFeatures adopts a legacy feature or creates one, then rebuilds buttons
 * and images from cached metadata. HandleValueUpdate copies each new mode into the feature, and
 * GetCommandValue sends a pressed button's value back to the same "mode" value. Icons and control
 * uses are chosen from each state's text label rather than its number, so they depend on the
 * wording the node reports.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Devices.Identification;
using ZWaveJS.NET;

using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.DeviceMappings
{
    class FeatureMappingThermostatMode : FeatureMappingBase
    {
        private const String PROPERTY_MODE = "mode";
        private const String PROPERTY_MANUFACTURER_DATA = "manufacturerData";
        /// <summary>
        /// Reference of the mode feature in HomeSeer; 0 means none has been found or created yet.
        /// </summary>
        private int _featRef;
        public FeatureMappingThermostatMode(HomeSeer.PluginSdk.Devices.HsDevice dev,
            NetworkController network, ZWaveJS.NET.ZWaveNode node,
            ZWaveJS.NET.Endpoint endpoint, ZWaveJS.NET.CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            // Falls back to 0 when the device has no feature for "mode", so the first
            // CreateUpdateHsFeatures call creates one.
            _featRef = FindHsFeature(dev, PROPERTY_MODE)?.Ref ?? 0;
        }

        /// <summary>
        /// Leaves label and states untouched unless cached metadata supplies a non-empty label or a
        /// non-null state list; errors are logged and swallowed, so states stays null and no
        /// rebuild happens.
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
                    if(md.states != null)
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

                    // Value IDs for any other property are ignored by this mapping.
                    if (prop == PROPERTY_MODE)
                    {
                        String label = "";
                        Dictionary<String, string> states = null;

                        GetValueMetada(valueId, ref label, ref states);


                        if (updateLegacyDev == true)
                        {
                            // Takes over the reference returned by UpdateLegacyHsFeature when it
                            // is positive.
                            int ret = UpdateLegacyHsFeature(dev, "Mode", PROPERTY_MODE);

                            if (ret > 0)
                            {
                                _featRef = ret;
                            }
                        }

                        // Re-creates the feature if the reference is 0 or no longer exists in
                        // HomeSeer, seeding it with the cached mode, or 0 when the cache returns
                        // null.
                        if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                        {
                            double val = _node.GetValueFromCache<double>(valueId) ?? 0;                           
                            _featRef = CreateHsFeature(dev, "Mode", val, PROPERTY_MODE);
                        }

                        Version curVer = _featRef.GetDeviceVersion();

                        // Buttons and images are rebuilt only when a state list exists and the
                        // feature has no stored version, has an older version than the entry
                        // assembly, or forceUpdate is set.
                        if (states != null && ((curVer == null || curVer < System.Reflection.Assembly.GetEntryAssembly().GetName().Version) || forceUpdate == true))
                        {
                            // Clearing before adding avoids duplicate buttons and graphics after a
                            // rebuild.
                            _hs.ClearStatusControlsByRef(_featRef);
                            _hs.ClearStatusGraphicsByRef(_featRef);

                            if (states != null)
                            {
                                foreach (var item in states)
                                {
                                    String stateLabel = item.Value;
                                    // Keys must parse as numbers; a bad key throws, the catch logs
                                    // it, and without the version stamp the next call rebuilds
                                    // again.
                                    double stateValue = Convert.ToDouble(item.Key);

                                    var stateCtrl = new HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button);
                                    stateCtrl.Label = stateLabel;
                                    stateCtrl.TargetValue = stateValue;
                                    // Matching is on the lower-cased label: a state "1" labelled
                                    // "Heat" becomes "heat" and gets ThermModeHeat and the heating
                                    // icon, while an unknown label such as "Dry" gets NotSpecified
                                    // and the no-status icon.
                                    stateCtrl.ControlUse = GetControlUse(stateLabel);
                                    _hs.AddStatusControlToFeature(_featRef, stateCtrl);

                                    var stateGraphic = new HomeSeer.PluginSdk.Devices.StatusGraphic(GetImage(stateLabel), stateValue, stateLabel);
                                    _hs.AddStatusGraphicToFeature(_featRef, stateGraphic);
                                }
                            }

                            int type = 17;
                            int subType = 3;

                            _featRef.SetDeviceType(EApiType.kAPITypeZWave, type, subType, "", CommandClassName);
                            // The version stamp prevents further rebuilds until the entry assembly
                            // version rises or forceUpdate is passed.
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
        /// All controls map to the single "mode" value on this endpoint and command class, and the
        /// event's ControlValue is written as is.
        /// </summary>
        public override Tuple<ValueID, object> GetCommandValue(HomeSeer.PluginSdk.Devices.Controls.ControlEvent cc)
        {
            ValueID vid = new ValueID() { property = PROPERTY_MODE, endpoint = _endpoint.index, commandClass = _cc.id };
            return Tuple.Create(vid, (object)cc.ControlValue);
        }

        /// <summary>
        /// Only this mapping's feature reference resolves to a value ID; any other reference
        /// returns null.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            if(featRef == _featRef)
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
        /// Labels must match exactly after lower-casing; "auxiliary" has an icon here but gets no
        /// specific control use in GetControlUse.
        /// </summary>
        private String GetImage(String status)
        {
            String mode = status.ToLower();

            if (mode == "off")
            {
                return "images/HomeSeer/status/off.gif";
            }
            else if (mode == "heat")
            {
                return "images/HomeSeer/status/heating.png";
            }
            else if (mode == "cool")
            {
                return "images/HomeSeer/status/cooling.png";
            }
            else if (mode == "auto")
            {
                return "images/HomeSeer/status/auto-mode.png";
            }
            else if (mode == "auxiliary")
            {
                return "images/HomeSeer/status/AuxHeat.png";
            }

            return "images/HomeSeer/status/nostatus.gif";
        }

        /// <summary>
        /// Only off, heat, cool and auto get a specific thermostat control use; every other label
        /// is NotSpecified.
        /// </summary>
        private HomeSeer.PluginSdk.Devices.Controls.EControlUse GetControlUse(String status)
        {
            String mode = status.ToLower();

            if (mode == "off")
            {
                return HomeSeer.PluginSdk.Devices.Controls.EControlUse.ThermModeOff;
            }
            else if (mode == "heat")
            {
                return HomeSeer.PluginSdk.Devices.Controls.EControlUse.ThermModeHeat;
            }
            else if (mode == "cool")
            {
                return HomeSeer.PluginSdk.Devices.Controls.EControlUse.ThermModeCool;
            }
            else if (mode == "auto")
            {
                return HomeSeer.PluginSdk.Devices.Controls.EControlUse.ThermModeAuto;
            }

            return HomeSeer.PluginSdk.Devices.Controls.EControlUse.NotSpecified;
        }
    }
}
