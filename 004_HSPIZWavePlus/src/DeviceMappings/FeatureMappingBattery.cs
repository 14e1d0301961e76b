/*
 * Tracks a node endpoint's battery level as one HomeSeer feature and keeps it fresh.
 * CreateUpdateHsFeatures acts only on the "level" value id: it adopts a legacy feature or creates
 * one seeded from the node's cached value. It then rebuilds the percentage graphics when the
 * version stamp is missing or older, or when forced. HandleValueUpdate writes new levels and
 * records when the last one arrived. HandleNodeAwake uses that time to poll the level through
 * GetValueIdForPolling when the reading is stale.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using Newtonsoft.Json.Linq;
using HSPI_ZWavePlus.Util;
using ZWaveJS.NET;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingBattery : FeatureMappingBase
    {
        private const string PROPERTY_BACKUP = "backup";
        private const string PROPERTY_CHARGING_STATUS = "chargingStatus";
        private const string PROPERTY_DISCONNECTED = "disconnected";
        private const string PROPERTY_IS_LOW = "isLow";
        private const string PROPERTY_LEVEL = "level";
        private const string PROPERTY_LOW_FLUID = "lowFluid";
        private const string PROPERTY_LOW_TEMPERATURE_STATUS = "lowTemperatureStatus";
        private const string PROPERTY_MAXIMUM_CAPACITY = "maximumCapacity";
        private const string PROPERTY_OVERHEATING = "overheating";
        private const string PROPERTY_RECHARGEABLE = "rechargeable";
        private const string PROPERTY_RECHARGE_OR_REPLACE = "rechargeOrReplace";
        private const string PROPERTY_TEMPERATURE = "temperature";

        /// <summary>
        /// Zero until a level feature is found or created; value updates are dropped while it is
        /// zero.
        /// </summary>
        private int _featRefLevel;
        /// <summary>
        /// DateTime.MinValue until the first level report arrives in this process, which
        /// HandleNodeAwake treats as never updated.
        /// </summary>
        private DateTime _lastLevelUpdate;

        public FeatureMappingBattery(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            _featRefLevel = FindHsFeature(dev, PROPERTY_LEVEL)?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            // Remember devices read Battery CC values often, only want to track level here
            foreach (ValueID vId in _valueIds)
            {
                // Each value id gets its own try block, so an exception is logged and the loop
                // moves on.
                try
                {
                    if (Convert.ToString(vId.property) != PROPERTY_LEVEL)
                    {
                        continue;
                    }

                    if (updateLegacyDev)
                    {
                        int featRef = UpdateLegacyHsFeature(dev, "Battery Level", PROPERTY_LEVEL);
                        if (featRef > 0)
                        {                            
                            _featRefLevel = featRef;
                        }
                    }

                    if ((_featRefLevel <= 0) || !_hs.DoesRefExist(_featRefLevel))
                    {
                        // Seeds the new feature from the node's cached level, or -1 when no cached
                        // value is returned.
                        double curValue = _node.GetValueFromCache<double>(vId, 2) ?? -1;
                        _featRefLevel = CreateHsFeature(dev, "Battery Level", curValue, PROPERTY_LEVEL);                        
                    }

                    Version v = _featRefLevel.GetDeviceVersion();
                    if (((v == null) || (v < Assembly.GetEntryAssembly().GetName().Version)) || forceUpdate)
                    {
                        _hs.ClearStatusControlsByRef(_featRefLevel);
                        _hs.ClearStatusGraphicsByRef(_featRefLevel);

                        // The graphic ranges cover 0 to 100 without gaps: 0-3, 4-36, 37-64, 65-89
                        // and 90-100, e.g. 50 shows battery_50.png. The -1 seed falls outside
                        // every range.
                        StatusGraphic batt0 = new StatusGraphic(ImagesStatusDir + "battery_0.png", 0, 3);
                        batt0.TargetRange.Suffix = "%";
                        _hs.AddStatusGraphicToFeature(_featRefLevel, batt0);

                        StatusGraphic batt25 = new StatusGraphic(ImagesStatusDir + "battery_25.png", 4, 36);
                        batt25.TargetRange.Suffix = "%";
                        _hs.AddStatusGraphicToFeature(_featRefLevel, batt25);

                        StatusGraphic batt50 = new StatusGraphic(ImagesStatusDir + "battery_50.png", 37, 64);
                        batt50.TargetRange.Suffix = "%";
                        _hs.AddStatusGraphicToFeature(_featRefLevel, batt50);

                        StatusGraphic batt75 = new StatusGraphic(ImagesStatusDir + "battery_75.png", 65, 89);
                        batt75.TargetRange.Suffix = "%";
                        _hs.AddStatusGraphicToFeature(_featRefLevel, batt75);

                        StatusGraphic batt100 = new StatusGraphic(ImagesStatusDir + "battery_100.png", 90, 100);
                        batt100.TargetRange.Suffix = "%";
                        _hs.AddStatusGraphicToFeature(_featRefLevel, batt100);

                        int devType = 0; // Unknown
                        int devSubType = 0;
                        _featRefLevel.SetDeviceType(EApiType.Slc_Controller, devType, devSubType, "", CommandClassName);

                        // Clear Log Changes capability flag if set
                        _featRefLevel.RemoveMiscFlag(EMiscFlag.LogOnChangeOnly);

                        // Stamping the version makes later calls skip this rebuild until the
                        // assembly version rises or an update is forced.
                        _featRefLevel.SetDeviceVersion(Assembly.GetEntryAssembly().GetName().Version);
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
            List<int> featRefs = new List<int>();
            if (_featRefLevel > 0)
            {
                featRefs.Add(_featRefLevel);
            }
            return featRefs;
        }

        /// <summary>
        /// Overridden as empty, so battery value notifications are ignored.
        /// </summary>
        public override void HandleValueNotification(ValueNotificationArgs vn)
        {
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            if (Convert.ToString(vu.property) == PROPERTY_LEVEL)
            {
                // The time is recorded even when no feature exists, so HandleNodeAwake still
                // counts the report as fresh.
                _lastLevelUpdate = DateTime.Now;
                if (_featRefLevel > 0)
                {
                    double value = Convert.ToDouble(vu.NewValue);
                    _hs.UpdateFeatureValueByRef(_featRefLevel, value);
                }
            }
        }

        public override void HandleNodeAwake()
        {
            // Polls when no level has arrived since start or the last one is over an hour old. For
            // example, a report 90 minutes ago gives 1.5 hours, which is over 1, so a poll is
            // sent; one 30 minutes ago gives 0.5, so none is sent.
            if ((_lastLevelUpdate == DateTime.MinValue) || ((DateTime.Now - _lastLevelUpdate).TotalHours > 1))
            {
                // Passing the level ref always matches the first branch of GetValueIdForPolling,
                // so the battery level value id for this endpoint is returned.
                ValueID vId = GetValueIdForPolling(_featRefLevel);
                Logger.LogDebug($"Sending Poll Value command for node {_node.id}, {vId.ToMyString()}");
                _node.PollValue(vId);
            }
        }

        /// <summary>
        /// Only the level feature can be polled: any other ref returns null.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            if (featRef == _featRefLevel)
            {
                return new ValueID() { commandClass = _cc.id, endpoint = _endpoint.index, property = PROPERTY_LEVEL };
            }

            return null;
        }
    }
}
