/*
 * Shows Central Scene button events on one HomeSeer feature whose value packs the scene number and
 * key action together as 1000 × scene + action. CreateUpdateHsFeatures builds one status graphic
 * for each scene value and each state listed in its cached metadata. HandleValueNotification
 * encodes incoming notifications the same way, so a notification lands on a graphic built earlier.
 * The state names from the metadata choose both the image and the readable label.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using NLog;
using System;
using System.Collections.Generic;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingCentralScene : FeatureMappingBase
    {
        private const string PROPERTY_SCENE = "scene";
        /// <summary>
        /// Ref of the single scene feature; 0 means not yet known, and notifications are then
        /// dropped.
        /// </summary>
        private int _featRef;

        public FeatureMappingCentralScene(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            _featRef = FindHsFeature(dev, PROPERTY_SCENE)?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            try
            {
                if (updateLegacyDev)
                {
                    int featRef = UpdateLegacyHsFeature(dev, "Central Scene", PROPERTY_SCENE);
                    if (featRef > 0)
                    {
                        _featRef = featRef;
                    }
                }
                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    // New features start at -1 rather than the 0 the switch and sensor mappings
                    // use.
                    _featRef = CreateHsFeature(dev, "Central Scene", -1, PROPERTY_SCENE);
                }
                Version ver = Utils.GetDeviceVersion(_featRef);
                // Graphics are rebuilt only when the stored version is missing or older than the
                // running assembly, or when forced; the new version is stored at the end.
                if (ver == null || ver < System.Reflection.Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                {
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);
                    // Each scene has its own value ID with the scene number in propertyKey, so
                    // graphics accumulate across all scenes on the one feature.
                    foreach (var v in _valueIds)
                    {
                        if (Convert.ToString(v.property) != PROPERTY_SCENE)
                        {
                            continue;
                        }
                        ValueMetadata meta = _node.GetValueMetadataFromCache(v, 20);
                        // Scenes without cached metadata or states get no graphics and only a
                        // warning; the remaining scenes still get theirs.
                        if (meta?.states != null)
                        {
                            foreach (var state in meta.states)
                            {
                                double scene = Convert.ToDouble(v.propertyKey);
                                // Example: scene 2 with state key 3 gives 2000 + 3 = 2003, the
                                // same value HandleValueNotification computes for that event.
                                double buttonValue = (1000 * scene) + Convert.ToDouble(state.Key);
                                string label = meta.label + " " + GetLabel(state.Value);
                                StatusGraphic sg = new StatusGraphic(GetImage(state.Value), buttonValue, label);
                                _hs.AddStatusGraphicToFeature(_featRef, sg);
                            }
                        }
                        else
                        {
                            Logger.LogWarning($"failed to get value meta data for endpoint {v.endpoint}, command class {v.commandClassName}, property {v.propertyName}");
                        }
                    }
                    int offReportType = 0;
                    int onReportType = 1;
                    Utils.SetDeviceType(_featRef, EApiType.Feature, offReportType, onReportType, "", CommandClassName);
                    // Clears the StatusOnly flag on the feature during each rebuild.
                    Utils.RemoveMiscFlag(_featRef, EMiscFlag.StatusOnly);
                    Utils.SetDeviceVersion(_featRef, System.Reflection.Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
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

        /// <summary>
        /// Central Scene events arrive as value notifications rather than value updates, so this
        /// override carries the feature's state changes.
        /// </summary>
        public override void HandleValueNotification(ValueNotificationArgs vn)
        {
            if (_featRef > 0 && Convert.ToString(vn.property) == PROPERTY_SCENE)
            {
                double scene = Convert.ToDouble(vn.propertyKey);
                // Uses the same encoding as the graphics; for example scene 1 with value 0 sets
                // the feature to 1000.
                double buttonValue = (1000 * scene) + Convert.ToDouble(vn.value);
                _hs.UpdateFeatureValueByRef(_featRef, buttonValue);
            }
        }

        /// <summary>
        /// Press counts need exact names, while held and released use Contains so that any state
        /// name including those words matches; anything else shows the no-status image.
        /// </summary>
        private string GetImage(string state)
        {
            if (state == "KeyPressed")
            {
                return "images/HomeSeer/status/Scene-Pressed-1.png";
            }
            if (state == "KeyPressed2x")
            {
                return "images/HomeSeer/status/Scene-Pressed-2.png";
            }
            if (state == "KeyPressed3x")
            {
                return "images/HomeSeer/status/Scene-Pressed-3.png";
            }
            if (state == "KeyPressed4x")
            {
                return "images/HomeSeer/status/Scene-Pressed-4.png";
            }
            if (state == "KeyPressed5x")
            {
                return "images/HomeSeer/status/Scene-Pressed-5.png";
            }
            if (state.Contains("KeyHeldDown"))
            {
                return "images/HomeSeer/status/Scene-Held.png";
            }
            if (state.Contains("KeyReleased"))
            {
                return "images/HomeSeer/status/Scene-Released.png";
            }
            return "images/HomeSeer/status/nostatus.gif";
        }

        private string GetLabel(string state)
        {
            if (state == "KeyPressed")
            {
                return "Key Pressed 1 Time";
            }
            if (state == "KeyPressed2x")
            {
                return "Key Pressed 2 Times";
            }
            if (state == "KeyPressed3x")
            {
                return "Key Pressed 3 Times";
            }
            if (state == "KeyPressed4x")
            {
                return "Key Pressed 4 Times";
            }
            if (state == "KeyPressed5x")
            {
                return "Key Pressed 5 Times";
            }
            if (state.Contains("KeyHeldDown"))
            {
                return "Key Held Down";
            }
            if (state.Contains("KeyReleased"))
            {
                return "Key Released";
            }
            // Unknown state names are shown as they are, so new states still get a readable label.
            return state;
        }
    }
}
