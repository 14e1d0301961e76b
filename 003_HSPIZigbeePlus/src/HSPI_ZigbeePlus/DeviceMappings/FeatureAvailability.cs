/*
 * Keeps a HomeSeer feature that shows whether the Zigbee device is online, stored as 1 for online
 * and 0 for offline. The constructor finds an existing feature by its "##availability##" property
 * extra data. CreateUpdateHsFeatures creates the feature only when the bridge has availability
 * enabled, and rebuilds its status graphics when the plugin version changes or when forced.
 * UpdateStatus then maps the availability strings from Zigbee2MQTT onto those two values.
 */
using System;
using System.Reflection;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using Zigbee2MqttNet.Models.Devices;
using HSPI_ZigbeePlus.Util;

namespace HSPI_ZigbeePlus.DeviceMappings
{
    internal class FeatureAvailability
    {
        
        protected const string ImagesStatusDir = "images/HomeSeer/status/";
        protected string _id;
        protected int _featRef = 0;

        protected static Controller _controller = Controller.GetInstance();
        protected static IHsController _hs = _controller.HS;

        public const string AVAILABILITY_PROPERTY = "##availability##";

        public FeatureAvailability(HsDevice dev, Device zigbeeDevice)
        {
            _id = zigbeeDevice?.IeeeAddress;
            // dev is null before the HomeSeer device exists. _featRef then stays 0, and
            // UpdateStatus does nothing until the feature is created.
            _featRef = FindHsFeature(dev)?.Ref ?? 0;
        }

        public void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                // When availability is not enabled in the bridge config, or the config is not
                // loaded yet, no feature is created or refreshed.
                if (_controller.Zigbee2MqttClient?.BridgeInfo?.Config?.AvailabilityEnabled != true)
                {
                    return;
                }
                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    PlugExtraData extraData = new PlugExtraData();
                    extraData.AddNamed("ieee_address", _id);
                    extraData.AddNamed("property", AVAILABILITY_PROPERTY);

                    string featureName = "Availability";

                    var newFeature = FeatureFactory.CreateFeature("ZigbeePlus", dev.Ref)
                        .WithName(featureName)
                        .WithLocation(dev.Location)
                        .WithLocation2(dev.Location2)
                        .WithExtraData(extraData)
                        .WithMiscFlags(EMiscFlag.ShowValues)
                        .WithDefaultValue(1d)
                        .PrepareForHs();

                    _featRef = _hs.CreateFeatureForDevice(newFeature);
                    Logger.LogInfo("Created " + featureName + " HS Feature for " + dev.Name);
                }
                
                Version prevVersion = Utils.GetDeviceVersion(_featRef);
                // Rebuilds the graphics when the feature has no stored version, when the stored
                // version is older than the running plugin, or when forced. Otherwise an unchanged
                // feature is left alone on each call.
                if ((prevVersion == null || prevVersion < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
                {
                    // Existing controls and graphics are cleared first so that repeated rebuilds
                    // do not stack duplicate entries.
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);
                    
                    StatusGraphic sg;
                    sg = new StatusGraphic(ImagesStatusDir + "alarm.png", 0, "Offline");
                    _hs.AddStatusGraphicToFeature(_featRef, sg);
                    sg = new StatusGraphic(ImagesStatusDir + "ok.png", 1, "Online");
                    _hs.AddStatusGraphicToFeature(_featRef, sg);

                    Utils.SetDeviceType(_featRef, EApiType.Sensor, 0, 0);
                    Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public void UpdateStatus(string availability)
        {
            if (_featRef > 0)
            {
                // Only the exact strings "online" and "offline" change the value. Any other
                // string, including null, is logged and leaves the value as it was.
                if (availability == "online")
                {
                    _hs.UpdateFeatureValueByRef(_featRef, 1);
                }
                else if (availability == "offline")
                {
                    _hs.UpdateFeatureValueByRef(_featRef, 0);
                }
                else
                {
                    Logger.LogDebug("Unexpected value for availability " + availability);
                }
            }
        }

        protected HsFeature FindHsFeature(HsDevice dev)
        {
            if (dev?.Features == null) return null;
            return dev.Features.Find(f => Utils.GetExtraData(f, "property") == AVAILABILITY_PROPERTY);
        }
    }
}
