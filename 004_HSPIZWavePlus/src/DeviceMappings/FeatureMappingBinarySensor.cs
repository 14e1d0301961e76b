/*
 * Keeps one HomeSeer status feature for each binary-sensor property of a Z-Wave endpoint and
 * stores their refs in a map from property to ref. The constructor fills the map from features
 * already on the device. CreateUpdateHsFeatures then adopts legacy features and creates missing
 * ones. When a feature's stored version is older than the running assembly, or a rebuild is
 * forced, it rebuilds the feature's two status graphics from the sensor type in the cached value
 * metadata. HandleValueUpdate later writes 0 or 255 into the mapped feature, and
 * GetValueIdForPolling turns a feature ref back into a value ID.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using NLog;
using System;
using System.Collections.Generic;
using System.Linq;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingBinarySensor : FeatureMappingBase
    {
        /// <summary>
        /// Feature values used for the idle (false) and triggered (true) states; the status
        /// graphics and HandleValueUpdate must use the same pair.
        /// </summary>
        private const int VALUE_FALSE = 0;
        private const int VALUE_TRUE = 255;
        /// <summary>
        /// Maps each value's property, as a string, to its HomeSeer feature ref; all later lookups
        /// go through this map.
        /// </summary>
        private Dictionary<string, int> _featRefs;

        public FeatureMappingBinarySensor(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            // Existing features are keyed by their "property" extra data; if two features carry
            // the same property, the last one wins.
            List<HsFeature> ftrs = FindAllHsFeature(dev);
            _featRefs = new Dictionary<string, int>();
            foreach (HsFeature ftr in ftrs)
            {
                string property = Utils.GetExtraData(ftr, "property");
                _featRefs[property] = ftr.Ref;
            }
        }

        /// <summary>
        /// Fills label and sensorType only when the metadata supplies them, so on a cache miss or
        /// an exception the caller's defaults survive (General and an empty label).
        /// </summary>
        private void GetValueMetada(ValueID vid, ref string label, ref EBinarySensorType sensorType)
        {
            try
            {
                ValueMetadata meta = _node.GetValueMetadataFromCache(vid, 20);
                if (meta != null)
                {
                    if (meta.ccSpecific != null && meta.ccSpecific.ContainsKey("sensorType"))
                    {
                        // The metadata's sensorType number is cast straight onto
                        // EBinarySensorType, which then picks the image and label in GetImage and
                        // GetStatusLabel.
                        sensorType = (EBinarySensorType)Convert.ToByte(meta.ccSpecific["sensorType"]);
                    }
                    if (!string.IsNullOrEmpty(meta.label))
                    {
                        label = meta.label;
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            foreach (ValueID v in _valueIds)
            {
                try
                {
                    string property = Convert.ToString(v.property);
                    EBinarySensorType sensorType = EBinarySensorType.General;
                    // The catch-all property name "Any" becomes "Binary Sensor"; other names are
                    // title-cased.
                    string name = v.propertyName == "Any" ? "Binary Sensor" : Utils.ToTitleCase(v.propertyName);
                    string label = "";
                    GetValueMetada(v, ref label, ref sensorType);
                    if (updateLegacyDev)
                    {
                        byte subType = (byte)sensorType;
                        // Command class version 1 or lower passes subtype 0 to the legacy update
                        // instead of the sensor type.
                        if (_cc.version <= 1)
                        {
                            subType = 0;
                        }
                        int featRef = UpdateLegacyHsFeature(dev, name, property, "", subType);
                        if (featRef > 0)
                        {
                            _featRefs[property] = featRef;
                        }
                    }
                    // Creates a feature when none is mapped or the mapped ref no longer exists in
                    // HomeSeer, so a deleted feature is recreated on the next call.
                    if (!_featRefs.ContainsKey(property) || !_hs.DoesRefExist(_featRefs[property]))
                    {
                        _featRefs[property] = CreateHsFeature(dev, name, 0, property, "");
                    }
                    Version ver = Utils.GetDeviceVersion(_featRefs[property]);
                    if (ver == null || ver < System.Reflection.Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                    {
                        // Clearing first keeps repeated rebuilds from stacking duplicate graphics
                        // on the feature.
                        _hs.ClearStatusControlsByRef(_featRefs[property]);
                        _hs.ClearStatusGraphicsByRef(_featRefs[property]);
                        string statusLabel = GetStatusLabel(property, sensorType, false);
                        StatusGraphic sg = new StatusGraphic(GetImage(property, sensorType, false), VALUE_FALSE, statusLabel);
                        _hs.AddStatusGraphicToFeature(_featRefs[property], sg);
                        statusLabel = GetStatusLabel(property, sensorType, true);
                        sg = new StatusGraphic(GetImage(property, sensorType, true), VALUE_TRUE, statusLabel);
                        _hs.AddStatusGraphicToFeature(_featRefs[property], sg);
                        int offReportType = 0;
                        int onReportType = 3;
                        Utils.SetDeviceType(_featRefs[property], EApiType.Feature, offReportType, onReportType, "", CommandClassName);
                        Utils.SetDeviceVersion(_featRefs[property], System.Reflection.Assembly.GetEntryAssembly().GetName().Version);
                    }
                }
                catch (Exception e)
                {
                    Logger.LogError(e.Message);
                    Logger.LogDebug(e.ToString());
                }
            }
        }

        /// <summary>
        /// Returns every mapped ref, including refs adopted from legacy features.
        /// </summary>
        public override List<int> GetFeatureRefs()
        {
            return _featRefs.Values.ToList();
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            string property = Convert.ToString(vu.property);
            // Updates for properties this mapping never registered are ignored.
            if (_featRefs.ContainsKey(property) && _featRefs[property] > 0)
            {
                // Any value Convert.ToBoolean reads as true gives 255, otherwise 0; a null value
                // converts to false and gives 0.
                double value = Convert.ToBoolean(vu.NewValue) ? VALUE_TRUE : VALUE_FALSE;
                _hs.UpdateFeatureValueByRef(_featRefs[property], value);
            }
        }

        public override ValueID GetValueIdForPolling(int featRef)
        {
            // Reverse lookup by linear scan; the first property whose ref matches is polled.
            foreach(var pair in _featRefs)
            {
                if (pair.Value == featRef)
                {
                    // binary sensor CC (valued id should not have propertyName)
                    return new ValueID()
                    {
                        commandClass = _cc.id,
                        endpoint = _endpoint.index,
                        property = pair.Key,
                    };
                }
            }
            // Null tells the caller the ref is not one of this mapping's features.
            return null;
        }

        /// <summary>
        /// Each sensor type uses a neutral idle image and a type-specific triggered image; types
        /// not listed fall back to generic off/on images.
        /// </summary>
        private string GetImage(string property, EBinarySensorType sensorType, bool value)
        {
            switch (sensorType)
            {
                case EBinarySensorType.CO:
                case EBinarySensorType.CO2:
                case EBinarySensorType.Smoke:
                    return ImagesStatusDir + (!value ? "ok.png" : "alarmsmoke.png");
                case EBinarySensorType.Water:
                case EBinarySensorType.Freeze:
                    return ImagesStatusDir + (!value ? "ok.png" : "alarm.png");
                case EBinarySensorType.Heat:
                    return ImagesStatusDir + (!value ? "ok.png" : "heat.png");
                case EBinarySensorType.Glass_Break:
                    return ImagesStatusDir + (!value ? "ok.png" : "Glass-Breakage.png");
                case EBinarySensorType.Door_Window:
                    return ImagesStatusDir + (!value ? "closed.png" : "open.png");
                case EBinarySensorType.Tamper:
                    return ImagesStatusDir + (!value ? "ok.png" : "tamperingcoverremoved.png");
                case EBinarySensorType.Motion:
                    return ImagesStatusDir + (!value ? "nomotion.gif" : "motion.gif");
                default:
                    return ImagesStatusDir + (!value ? "off.gif" : "on.gif");
            }
        }

        private string GetStatusLabel(string property, EBinarySensorType sensorType, bool value)
        {
            switch (sensorType)
            {
                case EBinarySensorType.CO:
                    return !value ? "OK" : "CO Detected";
                case EBinarySensorType.CO2:
                    return !value ? "OK" : "CO2 Detected";
                case EBinarySensorType.Smoke:
                    return !value ? "OK" : "Smoke Detected";
                case EBinarySensorType.Water:
                    return !value ? "OK" : "Water Detected";
                case EBinarySensorType.Freeze:
                    return !value ? "OK" : "Freezing";
                case EBinarySensorType.Heat:
                    return !value ? "OK" : "Heat";
                case EBinarySensorType.Glass_Break:
                    return !value ? "OK" : "Glass Breakage";
                case EBinarySensorType.Door_Window:
                    return !value ? "Closed" : "Open";
                case EBinarySensorType.Tamper:
                    return !value ? "OK" : "Tampered";
                case EBinarySensorType.Motion:
                    return !value ? "No Motion" : "Motion";
                default:
                    // Generic wording for General and any unlisted type, since the sensor's
                    // meaning is unknown.
                    return !value ? "Off-Closed-No Motion" : "On-Open-Motion";
            }
        }
    }
}
