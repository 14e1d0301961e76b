/*
 * Maps a text Zigbee2MQTT expose onto a HomeSeer feature that shows the latest string and offers
 * no controls. CreateUpdateHsFeatures creates the feature if needed and, once per plugin version
 * or when forced, resets it to a single plain graphic. UpdateFeatureValues writes each incoming
 * value as the feature's string and, when it parses as a number, as its value too.
 */
using System;
using System.Reflection;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZigbeePlus.Util;
using Zigbee2MqttNet.Models.Devices.Exposes;
using HSControl = HomeSeer.PluginSdk.Devices.Controls;


namespace HSPI_ZigbeePlus.DeviceMappings
{
    class FeatureMappingText : FeatureMappingBase
    {
        private new ExposeText _exposeText
        {
            get { return _expose as ExposeText; }
        }
        /// <summary>
        /// HomeSeer reference of the feature; 0 until one is found or created.
        /// </summary>
        private int _featRef;


        public FeatureMappingText(HsDevice dev, string ieeeAddress, ExposeText expose, ExposeSpecific specificParent, ExposeComposite compositeParent)
            : base(ieeeAddress, expose, specificParent, compositeParent)
        {
            _featRef = FindHsFeature(dev)?.Ref ?? 0;
        }


        public override void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                // Also recreates the feature when the stored reference no longer exists in
                // HomeSeer.
                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    _featRef = CreateHsFeature(dev);
                }

                Version version = Utils.GetDeviceVersion(_featRef);
                if (((version == null) || (version < Assembly.GetEntryAssembly().GetName().Version)) | forceUpdate)
                {
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);

                    if (_expose.IsPublished())
                    {
                        // A single graphic at value 0 with an empty label, so the display relies
                        // on the string set by UpdateFeatureValues.
                        StatusGraphic sg = new StatusGraphic("images/HomeSeer/status/no-status.png", 0.0, "");
                        _hs.AddStatusGraphicToFeature(_featRef, sg);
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


        public override void UpdateFeatureValues(object value)
        {
            try
            {
                if (_featRef > 0)
                {
                    string sVal = Convert.ToString(value);
                    _hs.UpdateFeatureValueStringByRef(_featRef, sVal);
                    // For example, "21.5" sets both the string and the value 21.5, while "idle"
                    // sets only the string.
                    if (double.TryParse(sVal, out double dVal))
                    {
                        _hs.UpdateFeatureValueByRef(_featRef, dVal);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }


        public override object GetCommand(HSControl.ControlEvent cc)
        {
            // Text features get no status controls, so there is never a command to send.
            return null;
        }
    }
}
