/*
 * Keeps one HomeSeer feature for each alarm type that this endpoint reports under the "state"
 * property, and carries the sensor's on/off state across to it. The constructor rebuilds the
 * propertyKey-to-ref dictionary from the extra data stored on the device's existing features.
 * CreateUpdateHsFeatures fills the same dictionary with adopted legacy refs or newly created
 * features, and rebuilds status graphics when needed. HandleValueUpdate and GetValueIdForPolling
 * then use the dictionary: the first to find a feature by propertyKey, the second to find a
 * propertyKey by feature ref.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    /// <summary>
    /// Maps a Command Class of type Alarm Sensor to a device in HS and back. Translates commands in both directions. Creates and updates devices.
    /// </summary>
    class FeatureMappingAlarmSensor : FeatureMappingBase
    {
        #region Constants
        private const string PROPERTY_DURATION   = "duration";
        private const string PROPERTY_SEVERITY   = "severity";
        public  const string PROPERTY_STATE      = "state";

        /// <summary>
        /// HomeSeer feature values for the two shown states: HandleValueUpdate writes 255 for a
        /// true alarm state and 0 for false, and the status graphics are keyed on exactly these two
        /// numbers.
        /// </summary>
        private const int VALUE_NO_ALARM         = 0;
        private const int VALUE_ALARM            = 255;

        #endregion




        // handle feature refs
        private Dictionary<string, int> _featRefs;


        #region Constructor


        public FeatureMappingAlarmSensor(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base (network, node, endpoint, cc, valueIds)
        {
            // find existing refs for index (alarm type) => ref mapping
            var allFeats = FindAllHsFeature(dev);
            // Keyed by the propertyKey as text (the alarm type number, e.g. "1"), valued by HS
            // feature ref; if two features carry the same key, the later one in the list wins.
            _featRefs = new Dictionary<string, int>();
            foreach (var feat in allFeats)
            {
                // Features whose "property" extra data is anything other than "state" are not
                // indexed, so they are never updated or polled through this mapping.
                if (Util.Utils.GetExtraData(feat, "property") != PROPERTY_STATE)
                    continue;

                var featIdx = Util.Utils.GetExtraData(feat, "property_key");
                _featRefs[featIdx] = feat.Ref;
            }
        }       // Constructor


        #endregion




        /// <summary>
        /// Creates all HSFeatures for this node
        /// </summary>
        /// <param name="dev"></param>
        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            // Each ValueID is handled inside its own try, so a failure on one alarm type is logged
            // and the loop still goes on to the others.
            foreach (ValueID vid in _valueIds)
            {
                try
                {
                    string property = Convert.ToString(vid.property);
                    if (property != PROPERTY_STATE)
                        continue;

                    string propertyKey = Convert.ToString(vid.propertyKey);

                    // The propertyKey is turned into an int and cast to the enum; a key that
                    // cannot be converted throws and skips this value, while an unlisted number
                    // gets the "Unknown Alarm Type" label.
                    EAlarmSensorType sensorType = (EAlarmSensorType)Convert.ToInt32(vid.propertyKey);
                    string name = GetAlarmTypeLabel(sensorType);

                    if (updateLegacyDev)
                    {
                        // The numeric sensor type is passed as the index for legacy matching; a
                        // positive result means an old device was taken over and replaces whatever
                        // ref was known.
                        int refInUse = UpdateLegacyHsFeature(dev, name, property, propertyKey, (int) sensorType, -1, -1);
                        if (refInUse > 0)
                            _featRefs[propertyKey] = refInUse;
                    }

                    // if done, we can create the hs feature
                    if (!_featRefs.ContainsKey(propertyKey) || !_hs.DoesRefExist(_featRefs[propertyKey]))
                    {
                        // Reached when no ref is known for this key or the known ref was deleted
                        // in HomeSeer; the new ref overwrites the stale entry.
                        _featRefs[propertyKey] = CreateHsFeature(dev, name, 0, property, propertyKey);
                    }

                    Version devVersion = Util.Utils.GetDeviceVersion(_featRefs[propertyKey]);
                    // Graphics are rebuilt when the feature has no version stamp, was stamped by
                    // an older assembly (e.g. 1.2.0 against a running 1.3.0), or forceUpdate is
                    // set.
                    if (devVersion == null || devVersion < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                    {
                        // update to latest version
                        _hs.ClearStatusControlsByRef(_featRefs[propertyKey]);
                        _hs.ClearStatusGraphicsByRef(_featRefs[propertyKey]);
                        StatusGraphic sg;
                        sg = new StatusGraphic("images/HomeSeer/status/ok.png", VALUE_NO_ALARM, "OK");
                        _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);
                        sg = new StatusGraphic(GetAlarmImage(sensorType), VALUE_ALARM, "Alarm");
                        _hs.AddStatusGraphicToFeature(_featRefs[propertyKey], sg);

                        // set plugin def extra data so device can be re-created after reset
                        const int devType = 0;
                        const int devSubType = 3;
                        // The device type and subtype written here are the same for every alarm
                        // feature; only the label and image differ by type.
                        Util.Utils.SetDeviceType(_featRefs[propertyKey], EApiType.Niobe_Z_Wave_Device, devType, devSubType, "", CommandClassName);

                        // Stamping happens last, so an exception in the steps above leaves the
                        // feature unstamped and the rebuild is tried again on the next call.
                        Util.Utils.SetDeviceVersion(_featRefs[propertyKey], (Assembly.GetEntryAssembly().GetName().Version));
                    }
                }
                catch (Exception ex)
                {
                    // The short message goes to the error log and the full stack trace only to the
                    // debug log.
                    Logger.LogError(ex.Message);
                    Logger.LogDebug(ex.ToString());
                }
            }
        }       // CreateUpdateHsFeatures()


        /// <summary>
        /// Get all Hs feature refs that are mapped by this feature mapping
        /// </summary>
        /// <returns></returns>
        public override List<int> GetFeatureRefs()
        {
            // Returns a new list built from the dictionary's values, so callers changing it do not
            // touch the mapping.
            return _featRefs.Values.ToList<int>();
        }


        /// <summary>
        /// Handles a Z-Wave JS value update
        /// </summary>
        /// <param name="vu"></param>
        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            string property = Convert.ToString(vu.property);
            if (property != PROPERTY_STATE)
                return;

            string propertyKey = Convert.ToString(vu.propertyKey);

            // Updates for alarm types that have no feature yet, or whose ref is not positive, are
            // dropped.
            if (_featRefs.ContainsKey(propertyKey) && _featRefs[propertyKey] > 0)
            {
                // The Z-Wave value is treated as a boolean: true gives 255 (Alarm graphic), false
                // gives 0 (OK graphic).
                double value = Convert.ToBoolean(vu.NewValue) == true ? VALUE_ALARM : VALUE_NO_ALARM;
                _hs.UpdateFeatureValueByRef(_featRefs[propertyKey], value);
            }
        }       // HandleValueUpdate()


        /// <summary>
        /// Searches the dictionary by value, because it is keyed by propertyKey; the key text is
        /// converted back to an int for the ValueID.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            foreach (var kvp in _featRefs)
            {
                if (kvp.Value != featRef)
                    continue;

                return new ValueID()
                {
                    commandClass = _cc.id,
                    endpoint     = _endpoint.index,
                    property     = PROPERTY_STATE,
                    propertyKey  = Convert.ToInt32(kvp.Key)
                };
            }

            // Returned when the ref does not belong to any alarm type of this mapping.
            return null;
        }




        #region Misc Methods


        private string GetAlarmImage(EAlarmSensorType sensorType)
        {
            // Smoke, CO and CO2 share one image; every type not listed, including GeneralPurpose
            // and WaterLeak, gets the generic alarm image.
            switch (sensorType)
            {
                case EAlarmSensorType.Smoke:
                case EAlarmSensorType.CO:
                case EAlarmSensorType.CO2:
                    return "images/HomeSeer/status/alarmsmoke.png";
                case EAlarmSensorType.Heat:
                    return "images/HomeSeer/status/heat.png";
                default:
                    return "images/HomeSeer/status/alarm.png";
            }
        }


        private string GetAlarmTypeLabel(EAlarmSensorType sensorType)
        {
            switch (sensorType)
            {
                case EAlarmSensorType.GeneralPurpose:
                    return "General Purpose Alarm";
                case EAlarmSensorType.Smoke:
                    return "Smoke Alarm";
                case EAlarmSensorType.CO:
                    return "Carbon Monoxyde Alarm";
                case EAlarmSensorType.CO2:
                    return "Carbon Dioxyde Alarm";
                case EAlarmSensorType.Heat:
                    return "Heat Alarm";
                case EAlarmSensorType.WaterLeak:
                    return "Water Leak Alarm";
                case EAlarmSensorType.Any:
                    return "(First Supported Alarm)";
                default:
                    return "Unknown Alarm Type";
            }
        }


        #endregion


    }
}
