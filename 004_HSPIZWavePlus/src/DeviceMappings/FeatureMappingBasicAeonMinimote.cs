/*
 * Shows a remote's button activity as a single "Action" feature. Two sources feed that feature's
 * value: Basic "currentValue" updates are written through unchanged, and Scene Activation
 * "sceneId" notifications are scaled by ten. CreateUpdateHsFeatures adopts a legacy feature, or
 * else creates a new one. It then rebuilds the status graphics only when the version stamped on
 * the feature is missing, older than the running assembly, or an update is forced. Both handlers
 * ignore events until a feature ref is known.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingBasicAeonMinimote : FeatureMappingBase
    {
        private const string PROPERTY_CURRENT_VALUE = "currentValue";
        private const string PROPERTY_TARGET_VALUE = "targetValue";

        /// <summary>
        /// Ref of the Action feature. Zero means not yet found or created, which suppresses value
        /// updates.
        /// </summary>
        private int _featRef = 0;

        public FeatureMappingBasicAeonMinimote(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            // Reattaches to a feature created in an earlier run, so handlers work before
            // CreateUpdateHsFeatures is called.
            _featRef = FindHsFeature(dev, PROPERTY_CURRENT_VALUE)?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            try
            {
                if (updateLegacyDev)
                {
                    // A legacy feature that is found replaces the ref from the constructor.
                    int featRef = UpdateLegacyHsFeature(dev, "Action", PROPERTY_CURRENT_VALUE);
                    if (featRef > 0)
                    {
                        _featRef = featRef;
                    }
                }

                // Also recreates the feature when the stored ref points at one that was deleted.
                if ((_featRef <= 0) || !_hs.DoesRefExist(_featRef))
                {
                    _featRef = CreateHsFeature(dev, "Action", 0, PROPERTY_CURRENT_VALUE);
                }

                Version v = _featRef.GetDeviceVersion();
                // The version stamp written at the end of this block makes later calls skip the
                // rebuild until the assembly version increases.
                if (((v == null) || (v < Assembly.GetEntryAssembly().GetName().Version)) || forceUpdate)
                {
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);

                    StatusGraphic graphic;
                    // Graphic values are the scaled scene ids from HandleValueNotification: 0 is
                    // idle, odd multiples of ten are presses and even multiples are long presses.
                    // For example, scene 3 gives 30, which shows "Button 2 Pressed".
                    graphic = new StatusGraphic(ImagesStatusDir + "ok.png", 0, "Ready");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    graphic = new StatusGraphic(ImagesStatusDir + "Scene-Pressed-1.png", 10, "Button 1 Pressed");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    graphic = new StatusGraphic(ImagesStatusDir + "Scene-Held.png", 20, "Button 1 Long Pressed");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    graphic = new StatusGraphic(ImagesStatusDir + "Scene-Pressed-1.png", 30, "Button 2 Pressed");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    graphic = new StatusGraphic(ImagesStatusDir + "Scene-Held.png", 40, "Button 2 Long Pressed");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    graphic = new StatusGraphic(ImagesStatusDir + "Scene-Pressed-1.png", 50, "Button 3 Pressed");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    graphic = new StatusGraphic(ImagesStatusDir + "Scene-Held.png", 60, "Button 3 Long Pressed");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    graphic = new StatusGraphic(ImagesStatusDir + "Scene-Pressed-1.png", 70, "Button 4 Pressed");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    graphic = new StatusGraphic(ImagesStatusDir + "Scene-Held.png", 80, "Button 4 Long Pressed");
                    _hs.AddStatusGraphicToFeature(_featRef, graphic);

                    // Graphic display type
                    _hs.UpdatePropertyByRef(_featRef, EProperty.FeatureDisplayType, EFeatureDisplayType.Graphic);

                    int devType = 0; // Unknown
                    int devSubType = 0;
                    _featRef.SetDeviceType(EApiType.Slc_Controller, devType, devSubType, "", CommandClassName);

                    // Clear Log Changes capability flag if set
                    _featRef.RemoveMiscFlag(EMiscFlag.LogOnChangeOnly);

                    _featRef.SetDeviceVersion(Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception ex)
            {
                // Errors are logged rather than thrown, so one failing feature does not stop the
                // caller's setup of other mappings.
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public override List<int> GetFeatureRefs()
        {
            List<int> featRefs = new List<int>();
            if (_featRef > 0)
            {
                featRefs.Add(_featRef);
            }
            return featRefs;
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            // Only the current value is shown, and it is written as the raw number.
            if ((_featRef > 0) && (Convert.ToString(vu.property) == PROPERTY_CURRENT_VALUE))
            {
                double value = Convert.ToDouble(vu.NewValue);
                _hs.UpdateFeatureValueByRef(_featRef, value);
            }
        }

        public override void HandleValueNotification(ValueNotificationArgs vn)
        {
            if ((_featRef > 0) && (vn.commandClass == (int)ECommandClass.SCENE_ACTIVATION) && (Convert.ToString(vn.property) == "sceneId"))
            {
                // Scales the scene id onto the graphic values, e.g. sceneId 8 becomes 80, "Button
                // 4 Long Pressed". A scene id without a matching graphic still sets the value.
                double value = 10 * Convert.ToDouble(vn.value);
                _hs.UpdateFeatureValueByRef(_featRef, value);
            }
        }
    }
}
