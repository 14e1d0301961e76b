/*
 * Maps a Z-Wave door lock command class onto one HomeSeer feature driven by the currentMode value.
 * The constructor recovers the feature ref from the device. CreateUpdateHsFeatures creates or
 * rebuilds the feature with Lock and Unlock buttons and one status graphic per state listed in the
 * value metadata. HandleValueUpdate copies reported modes into the feature, and GetCommandValue
 * turns button presses into targetMode writes, all through the single _featRef field.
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
    class FeatureMappingDoorLock : FeatureMappingBase
    {
        private const string PROPERTY_CURRENT_MODE = "currentMode";
        private const string PROPERTY_TARGET_MODE = "targetMode";

        /// <summary>
        /// Ref of the lock feature, 0 until one is found or created; the other methods test it
        /// against 0 or compare incoming refs with it.
        /// </summary>
        private int _featRef;

        public FeatureMappingDoorLock(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds)
            : base(network, node, endpoint, cc, valueIds)
        {
            _featRef = FindHsFeature(dev, PROPERTY_CURRENT_MODE, "")?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            foreach (ValueID vid in _valueIds)
            {
                try
                {
                    string property = Convert.ToString(vid.property);
                    // Only currentMode gets a feature; other values of this command class are
                    // skipped.
                    if (property != PROPERTY_CURRENT_MODE)
                        continue;

                    // create
                    if (updateLegacyDev)
                    {
                        int legRef = UpdateLegacyHsFeature(dev, "Door Lock", PROPERTY_CURRENT_MODE, "", -1, -1, -1);
                        if (legRef > 0)
                        {
                            _featRef = legRef;
                        }
                    }

                    // A ref that HomeSeer no longer knows is treated as missing, so a deleted lock
                    // feature is recreated.
                    if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                    {
                        _featRef = CreateHsFeature(dev, "Door Lock", 0, PROPERTY_CURRENT_MODE);
                    }

                    // Update the HS feature if we initially created it, or if its original
                    // creation did not complete successfully (supported by setting the HSD version to null
                    // and only setting it at the end if creation is complete, core version 2.9.23+).

                    var version = Utils.GetDeviceVersion(_featRef);
                    if (version == null || version < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                    {
                        // Clearing first makes a rebuild replace the previous controls and
                        // graphics instead of adding duplicates.
                        _hs.ClearStatusControlsByRef(_featRef);
                        _hs.ClearStatusGraphicsByRef(_featRef);

                        // status controls
                        StatusControl sc
                            = new StatusControl(EControlType.Button)
                            {
                            Label = "Unlock",
                            TargetValue = 0,
                            ControlUse = EControlUse.DoorUnLock
                        };
                        _hs.AddStatusControlToFeature(_featRef, sc);

                        // Unlock sends 0 and Lock sends 255. GetCommandValue passes the pressed
                        // value straight through as the targetMode.
                        sc = new StatusControl(EControlType.Button)
                        {
                            Label = "Lock",
                            TargetValue = 255,
                            ControlUse = EControlUse.DoorLock
                        };
                        _hs.AddStatusControlToFeature(_featRef, sc);

                        // status graphics
                        ValueMetadata valueMeta = _node.GetValueMetadataFromCache(vid, 20);
                        // Graphics come from the metadata states. Their keys are numeric strings,
                        // parsed to doubles so they line up with the values HandleValueUpdate
                        // stores. Without metadata, the feature gets buttons but no graphics, and
                        // a warning is logged.
                        if (valueMeta?.states != null)
                        {
                            foreach (KeyValuePair<string, string> kv in valueMeta.states)
                            {
                                double key = Convert.ToDouble(kv.Key);
                                // The label is converted from camel case for display, while the
                                // raw state text chooses the image.
                                string value = Utils.CamelCaseToTitleCase(kv.Value);
                                StatusGraphic sg = new StatusGraphic(GetImage(kv.Value), key, value);
                                _hs.AddStatusGraphicToFeature(_featRef, sg);
                            }
                        }
                        else
                        {
                            Logger.LogWarning(string.Format("failed to get value meta data for endpoint {0}, command class {1}, property {2}", vid.endpoint, vid.commandClassName, vid.propertyName));
                        }

                        _hs.UpdatePropertyByRef(_featRef, EProperty.FeatureDisplayType, EFeatureDisplayType.Important);

                        // general device properties
                        int type = 0;
                        int subType = 0;
                        Utils.SetDeviceType(_featRef, EApiType.Feature, type, subType, "", CommandClassName);
                        Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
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
            List<int> refs = new List<int>();

            if (_featRef > 0)
            {
                refs.Add(_featRef);
            }

            return refs;
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            // No feature exists yet, so there is nothing to update.
            if (_featRef <= 0)
                return;

            if (Convert.ToString(vu.property) == PROPERTY_CURRENT_MODE)
            {
                double dbl = Convert.ToDouble(vu.NewValue);
                _hs.UpdateFeatureValueByRef(_featRef, dbl);
            }
        }

        /// <summary>
        /// Every control event becomes a targetMode write, whatever its target ref, with the
        /// control value truncated to int.
        /// </summary>
        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            ValueID vid = new ValueID
            {
                property = PROPERTY_TARGET_MODE,
                endpoint = _endpoint.index,
                commandClass = _cc.id
            };
            int val = (int)cc.ControlValue;
            return Tuple.Create(vid, (object)val);
        }

        public override ValueID GetValueIdForPolling(int featRef)
        {
            // Only the lock feature is polled, and it reads currentMode.
            if (featRef == _featRef)
            {
                return new ValueID
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_CURRENT_MODE
                };
            }
            return null;
        }

        private string GetImage(string state)
        {
            // Order matters: "unsecured" contains "secured", so it has to be tested first, or an
            // unlocked state would get the locked image. A state that is neither of these nor
            // exactly "unknown" gets the no-status image.
            if (state.ToLower().Contains("unsecured"))
            {
                return "images/HomeSeer/status/unlocked.gif";
            }
            else if (state.ToLower().Contains("secured"))
            {
                return "images/HomeSeer/status/locked.gif";
            }
            else if (state.ToLower() == "unknown")
            {
                return "images/HomeSeer/status/unknown.png";
            }
            else // jammed
            {
                return "images/HomeSeer/status/nostatus.gif";
            }
        }

    }
}
