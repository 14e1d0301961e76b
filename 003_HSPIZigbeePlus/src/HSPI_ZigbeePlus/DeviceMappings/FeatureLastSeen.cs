/*
 * Keeps a HomeSeer feature that shows the last-seen text Zigbee2MQTT reports for a device. The
 * constructor finds an existing feature by its "##last_seen##" property extra data.
 * CreateUpdateHsFeatures creates the feature and refreshes its single graphic unless the bridge's
 * advanced last_seen setting is missing or "disable". UpdateStatus writes the reported text as the
 * feature's string value.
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
    internal class FeatureLastSeen
    {
        
        protected const string ImagesStatusDir = "images/HomeSeer/status/";
        protected string _id;
        protected int _featRef = 0;

        protected static Controller _controller = Controller.GetInstance();
        protected static IHsController _hs = _controller.HS;

        public const string LASTSEEN_PROPERTY = "##last_seen##";

        public FeatureLastSeen(HsDevice dev, Device zigbeeDevice)
        {
            _id = zigbeeDevice?.IeeeAddress;
            // When dev is null, no feature ref is known yet, so CreateUpdateHsFeatures will create
            // the feature and UpdateStatus is skipped until then.
            _featRef = FindHsFeature(dev)?.Ref ?? 0;
        }

        public void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                // A missing config or the value "disable" means Zigbee2MQTT sends no last_seen, so
                // the feature is neither created nor refreshed.
                if (_controller.Zigbee2MqttClient?.BridgeInfo?.Config?.Advanced?.LastSeen == null || 
                    _controller.Zigbee2MqttClient?.BridgeInfo?.Config?.Advanced?.LastSeen == "disable")
                {
                    return;
                }

                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    PlugExtraData extraData = new PlugExtraData();
                    extraData.AddNamed("ieee_address", _id);
                    extraData.AddNamed("property", LASTSEEN_PROPERTY);

                    string featureName = "Last Seen";

                    var newFeature = FeatureFactory.CreateFeature("ZigbeePlus", dev.Ref)
                        .WithName(featureName)
                        .WithLocation(dev.Location)
                        .WithLocation2(dev.Location2)
                        .WithExtraData(extraData)
                        .WithMiscFlags(EMiscFlag.ShowValues)
                        .WithDefaultValue(0d)
                        .PrepareForHs();

                    _featRef = _hs.CreateFeatureForDevice(newFeature);
                    Logger.LogInfo("Created " + featureName + " HS Feature for " + dev.Name);
                }
                
                Version prevVersion = Utils.GetDeviceVersion(_featRef);
                // The same version check as the availability feature. The graphic is rebuilt when
                // the stored version is missing or older than the running plugin, or when forced.
                if ((prevVersion == null || prevVersion < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
                {
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);
                    
                    // One graphic is bound to value 0, which is the numeric value this feature
                    // keeps. The timestamp itself lives in the string value, not the number.
                    StatusGraphic sg = new StatusGraphic(ImagesStatusDir + "timers.png", 0, "");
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

        /// <summary>
        /// The text is passed through unchanged, whatever format Zigbee2MQTT uses for last_seen.
        /// DeviceMapping converts the raw value with Convert.ToString before calling this.
        /// </summary>
        public void UpdateStatus(string lastSeen)
        {
            if (_featRef > 0)
            {
                _hs.UpdateFeatureValueStringByRef(_featRef, lastSeen);
            }
        }

        protected HsFeature FindHsFeature(HsDevice dev)
        {
            if (dev?.Features == null) return null;
            return dev.Features.Find(f => Utils.GetExtraData(f, "property") == LASTSEEN_PROPERTY);
        }
    }
}
