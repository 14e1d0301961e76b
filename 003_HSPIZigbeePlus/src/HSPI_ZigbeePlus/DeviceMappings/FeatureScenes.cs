/*
 * Holds the scenes of one Zigbee device or group and presents them as a HomeSeer feature with one
 * button per scene. The constructors record the device's IEEE address or the group id, find an
 * existing scenes feature by its marker property and load the scene list. CreateUpdateHsFeatures
 * then creates the feature if it is absent and rebuilds its buttons and graphics. UpdateStatus
 * shows the recalled scene, and GetCommands turns a button press into a scene_recall payload.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZigbeePlus.Util;
using Zigbee2MqttNet.Models;
using Zigbee2MqttNet.Models.Devices;


namespace HSPI_ZigbeePlus.DeviceMappings
{
    class FeatureScenes
    {
        #region Fields
        protected const string ImagesStatusDir = "images/HomeSeer/status/";
        protected const double EPSILON = 0.001;

        /// <summary>
        /// Marker stored as the feature's property extra data; FindHsFeature uses it to pick the
        /// scenes feature out of the device's features.
        /// </summary>
        public const string SCENES_PROPERTY = "##scenes##";

        protected static Controller _controller = Controller.GetInstance();
        protected static IHsController _hs = _controller.HS;

        protected string _id;
        protected List<Scene> _scenes;
        protected int _featRef;
        /// <summary>
        /// Decides whether a new feature's extra data is keyed by group_id or ieee_address.
        /// </summary>
        protected bool _isGroup;
        #endregion

        #region Constructors
        public FeatureScenes(HsDevice dev, Device zigbeeDevice)
        {
            _id = zigbeeDevice?.IeeeAddress;
            _featRef = FindHsFeature(dev)?.Ref ?? 0;
            UpdateScenes(zigbeeDevice);
            _isGroup = false;
        }


        public FeatureScenes(HsDevice dev, Group zigbeeGroup)
        {
            _id = zigbeeGroup.Id;
            _featRef = FindHsFeature(dev)?.Ref ?? 0;
            UpdateScenes(zigbeeGroup);
            _isGroup = true;
        }
        #endregion

        #region Methods
        /// <summary>
        /// Builds a new list from every endpoint's scenes, so a scene present on several endpoints
        /// appears once per endpoint. With no endpoints the list is empty.
        /// </summary>
        public void UpdateScenes(Device zigbeeDevice)
        {
            _scenes = new List<Scene>();
            if (zigbeeDevice?.Endpoints != null)
            {
                foreach (var ep in zigbeeDevice.Endpoints.Values)
                {
                    if (ep.Scenes != null && ep.Scenes.Count > 0)
                    {
                        _scenes.AddRange(ep.Scenes);
                    }
                }
            }
        }


        public void UpdateScenes(Group zigbeeGroup)
        {
            // Keeps the group's own list rather than a copy, and keeps the previous list when the
            // group has none.
            if (zigbeeGroup?.Scenes != null)
            {
                _scenes = zigbeeGroup.Scenes;
            }
        }


        public void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                // With no scenes, no feature is created, and an existing one is left untouched.
                if (_scenes == null || _scenes.Count < 1)
                {
                    return;
                }

                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    PlugExtraData extraData = new PlugExtraData();
                    // The id plus the marker property tie the feature back to this device or
                    // group.
                    extraData.AddNamed(_isGroup ? "group_id" : "ieee_address", _id);
                    extraData.AddNamed("property", SCENES_PROPERTY);
                    string name = "Scenes";
                    NewFeatureData data = HomeSeer.PluginSdk.Devices.FeatureFactory
                            .CreateFeature("ZigbeePlus", dev.Ref)
                            .WithName(name)
                            .WithLocation(dev.Location)
                            .WithLocation2(dev.Location2)
                            .WithExtraData(extraData)
                            .WithMiscFlags(EMiscFlag.NoLog)
                            .WithDefaultValue(-1)
                            .PrepareForHs();
                    _featRef = _hs.CreateFeatureForDevice(data);
                    Logger.LogInfo("Created " + name + " HS Feature for " + dev.Name);
                }

                Version version = Utils.GetDeviceVersion(_featRef);
                if (((version == null) || (version < Assembly.GetEntryAssembly().GetName().Version)) | forceUpdate)
                {
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);

                    StatusGraphic sg;
                    if (_scenes != null)
                    {
                        // Each scene's id is both the button's target value and the graphic's
                        // value, so a pressed button or a reported scene shows that scene's name.
                        foreach (Scene s in _scenes)
                        {
                            StatusControl sc = new StatusControl(EControlType.Button) { Label = s.Name, TargetValue = s.Id };
                            _hs.AddStatusControlToFeature(_featRef, sc);

                            sg = new StatusGraphic(ImagesStatusDir + "nostatus.gif", s.Id, s.Name);
                            _hs.AddStatusGraphicToFeature(_featRef, sg);
                        }
                    }

                    Utils.SetDeviceType(_featRef, EApiType.Feature, 0, 0);
                    Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }


        public void UpdateStatus(int sceneId)
        {
            // Ignored until the feature exists.
            if (_featRef > 0)
            {
                _hs.UpdateFeatureValueByRef(_featRef, sceneId);
            }
        }


        /// <summary>
        /// Uses only the first control event; its value is truncated to an int scene id, so 3.0
        /// gives scene_recall 3. Returns null when there are no events.
        /// </summary>
        public Dictionary<string, object> GetCommands(List<ControlEvent> controlEvents)
        {
            if (controlEvents == null || controlEvents.Count < 1)
            {
                return null;
            }

            Dictionary<string, object> payloads = new Dictionary<string, object>();
            payloads.Add("scene_recall", (int) controlEvents[0].ControlValue);
            return payloads;
        }


        protected HsFeature FindHsFeature(HsDevice dev)
        {
            if (dev?.Features == null)
            {
                return null;
            }

            // Returns the first feature whose property extra data equals the marker, or null when
            // the device or its feature list is null.
            return dev.Features.Find(f => f.GetExtraData("property") == SCENES_PROPERTY);
        }
        #endregion
    }
}
