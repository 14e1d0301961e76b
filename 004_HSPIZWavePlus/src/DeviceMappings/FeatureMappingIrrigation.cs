/*
 * Maps Z-Wave irrigation valves to HomeSeer features, one feature per valve, each with an Off
 * control and fixed run-time controls whose values are seconds. The constructor rebuilds the
 * valve-to-ref map from features already on the device. CreateUpdateHsFeatures adds missing
 * features and rebuilds their controls when the stored version is older than the running assembly.
 * HandleValueUpdate turns start/stop and master-valve reports into feature values, and
 * HandleControlRequest turns a chosen control into a duration write followed by a start, or into a
 * stop. Polling is throttled to one command-class refresh per 30 seconds.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;
using ZWaveJS.NET;
using HSPI_ZWavePlus.Util;
using System.Linq;

namespace HSPI_ZWavePlus.DeviceMappings
{
    /// <summary>
    /// Lawn sprinkler, lawn controller, or irrigation system.
    /// </summary>
    internal class FeatureMappingIrrigation : FeatureMappingBase
    {
        /// <summary>
        /// Property key that marks a valve's run start/stop value; features and value ids carrying
        /// it are the only ones this mapping handles as valves.
        /// </summary>
        private const string PROPERTY_KEY_VALVE_RUN_START_STOP = "startStop";
        /// <summary>
        /// Property key of the valve's run duration, read when a run starts and written before a
        /// run is started.
        /// </summary>
        private const string PROPERTY_KEY_VALVE_RUN_DURATION = "duration";
        /// <summary>
        /// Property whose false value means the master valve is closed, which resets every valve
        /// feature to 0.
        /// </summary>
        private const string PROPERTY_MASTER_VALVE_OPEN = "masterValveOpen";
        private const string PROPERTY_FIRST_OPEN_ZONE_ID = "firstOpenZoneId";

        /// <summary>
        /// Maps a valve's property, its valve id as text, to the HomeSeer feature ref; filled from
        /// existing features in the constructor and by CreateUpdateHsFeatures.
        /// </summary>
        private Dictionary<string, int> _featRefs;
        /// <summary>
        /// Time of the last refresh made by HandlePollingRequest; the default DateTime.MinValue
        /// makes the first poll always run.
        /// </summary>
        private DateTime _latestPoll;

        public FeatureMappingIrrigation(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
            var features = FindAllHsFeature(dev);
            _featRefs = new Dictionary<string, int>();

            // Only features tagged with the start/stop property key are taken; their property
            // extra data is the valve id, the same text CreateUpdateHsFeatures builds from
            // vid.property.
            foreach (var feature in features)
            {
                var property = feature.GetExtraData("property");
                var propertyKey = feature.GetExtraData("property_key");

                if (propertyKey == PROPERTY_KEY_VALVE_RUN_START_STOP)
                {
                    _featRefs[property] = feature.Ref;
                }
            }
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            foreach (var vid in _valueIds)
            {
                try
                {
                    var propertyKey = Convert.ToString(vid.propertyKey);
                    if (propertyKey != PROPERTY_KEY_VALVE_RUN_START_STOP)
                    {
                        continue;
                    }

                    var valveProperty = Convert.ToString(vid.property);
                    var featName = $"Valve {valveProperty}";

                    // A feature is created when none is known for this valve or its stored ref no
                    // longer exists in HomeSeer.
                    if (!_featRefs.ContainsKey(valveProperty) || !_hs.DoesRefExist(_featRefs[valveProperty]))
                    {
                        _featRefs[valveProperty] = CreateHsFeature(dev, featName, 0, valveProperty, propertyKey);
                    }

                    var version = _featRefs[valveProperty].GetDeviceVersion();

                    // Because < binds tighter than |, this reads (version < assembly version) |
                    // forceUpdate: controls are rebuilt when no version is stored, when it is
                    // older than the running assembly, or when forced.
                    if (version == null || version < Assembly.GetEntryAssembly().GetName().Version | forceUpdate)
                    {
                        // Clearing first keeps the rebuilt controls and graphics from piling up on
                        // top of earlier ones.
                        _hs.ClearStatusControlsByRef(_featRefs[valveProperty]);
                        _hs.ClearStatusGraphicsByRef(_featRefs[valveProperty]);

                        StatusControl control;

                        // Each control's target value is the run time in seconds, e.g. 10 * 60 =
                        // 600 for 10 minutes; HandleControlRequest writes this number as the
                        // duration and HandleValueUpdate reports the duration back, so the
                        // matching control shows as active.
                        control = new StatusControl(EControlType.SingleTextFromList);
                        control.Label = "Off";
                        control.TargetValue = 0;
                        _hs.AddStatusControlToFeature(_featRefs[valveProperty], control);

                        control = new StatusControl(EControlType.SingleTextFromList);
                        control.Label = "On for 5 min";
                        control.TargetValue = 5 * 60;
                        _hs.AddStatusControlToFeature(_featRefs[valveProperty], control);

                        control = new StatusControl(EControlType.SingleTextFromList);
                        control.Label = "On for 10 min";
                        control.TargetValue = 10 * 60;
                        _hs.AddStatusControlToFeature(_featRefs[valveProperty], control);

                        control = new StatusControl(EControlType.SingleTextFromList);
                        control.Label = "On for 20 min";
                        control.TargetValue = 20 * 60;
                        _hs.AddStatusControlToFeature(_featRefs[valveProperty], control);

                        control = new StatusControl(EControlType.SingleTextFromList);
                        control.Label = "On for 30 min";
                        control.TargetValue = 30 * 60;
                        _hs.AddStatusControlToFeature(_featRefs[valveProperty], control);

                        control = new StatusControl(EControlType.SingleTextFromList);
                        control.Label = "On for 40 min";
                        control.TargetValue = 40 * 60;
                        _hs.AddStatusControlToFeature(_featRefs[valveProperty], control);

                        control = new StatusControl(EControlType.SingleTextFromList);
                        control.Label = "On for 50 min";
                        control.TargetValue = 50 * 60;
                        _hs.AddStatusControlToFeature(_featRefs[valveProperty], control);

                        control = new StatusControl(EControlType.SingleTextFromList);
                        control.Label = "On for 60 min";
                        control.TargetValue = 60 * 60;
                        _hs.AddStatusControlToFeature(_featRefs[valveProperty], control);

                        var graphic = new StatusGraphic("images/HomeSeer/status/valveclosed.png", 0, "Off");
                        _hs.AddStatusGraphicToFeature(_featRefs[valveProperty], graphic);

                        // Any value from 1 to 65535 shows the open graphic, covering both the
                        // fallback value 1 and durations in seconds such as 3600.
                        graphic = new StatusGraphic("images/HomeSeer/status/valveopen.png", 1, 65535);
                        graphic.Label = "On";
                        _hs.AddStatusGraphicToFeature(_featRefs[valveProperty], graphic);

                        var type = 0;
                        var typeSub = 0;
                        _featRefs[valveProperty].SetDeviceType((EApiType)513, type, typeSub, "", CommandClassName);

                        // Stamping the running assembly version keeps later calls from rebuilding
                        // again unless forced.
                        _featRefs[valveProperty].SetDeviceVersion(Assembly.GetEntryAssembly().GetName().Version);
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
            return _featRefs.Values.ToList();
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            var property = Convert.ToString(vu.property);

            // A closed master valve drops every valve feature to 0 at once, without waiting for
            // per-valve reports.
            if (property == PROPERTY_MASTER_VALVE_OPEN)
            {
                if (!Convert.ToBoolean(vu.NewValue))
                {
                    foreach (var featRef in _featRefs.Values)
                    {
                        _hs.UpdateFeatureValueByRef(featRef, 0);
                    }
                }
            }
            else if (Convert.ToString(vu.propertyKey) == PROPERTY_KEY_VALVE_RUN_START_STOP)
            {
                // Updates for valves without a known positive ref are ignored.
                if (_featRefs.ContainsKey(property) && _featRefs[property] > 0)
                {
                    double value = Convert.ToBoolean(vu.NewValue) ? 1 : 0;
                    if (value > 0)
                    {
                        var duration = new ValueID()
                        {
                            property = vu.property,
                            propertyKey = PROPERTY_KEY_VALVE_RUN_DURATION,
                            endpoint = _endpoint.index,
                            commandClass = _cc.id
                        };

                        // When a run starts, the feature value becomes the cached run duration in
                        // seconds; if the cache gives null it stays 1. Example: a start with
                        // duration 1200 gives 1200, which matches the On for 20 min control.
                        value = _node.GetValueFromCache<int>(duration, 2) ?? value;
                    }

                    _hs.UpdateFeatureValueByRef(_featRefs[property], value);
                }
            }
        }

        public override async Task<bool> HandlePollingRequest(int featRef)
        {
            var ret = true;

            // Refreshes at most once per 30 seconds; a request inside that window returns true
            // without contacting the node.
            if (_latestPoll == DateTime.MinValue || (DateTime.Now - _latestPoll).TotalSeconds > 30)
            {
                // The refresh covers the whole irrigation command class through the node's device
                // mapping, whichever valve feature asked, with a 60 second timeout.
                ret = await _network.DeviceMappings[_node.id].RefreshCCValues(ECommandClass.IRRIGATION, TimeSpan.FromSeconds(60));
                // Set after the await, so the 30 second window counts from when the refresh
                // finished.
                _latestPoll = DateTime.Now;
            }

            return ret;
        }

        public override async Task HandleControlRequest(HomeSeer.PluginSdk.Devices.Controls.ControlEvent cc)
        {
            if (cc.TargetRef.GetExtraData("property_key") == PROPERTY_KEY_VALVE_RUN_START_STOP)
            {
                int valveId = Convert.ToInt32(cc.TargetRef.GetExtraData("property"));

                var mapping = _network.DeviceMappings[_node.id];

                // A positive control value is a duration in seconds; 0, the Off control, or less
                // stops the run.
                if (cc.ControlValue > 0)
                {
                    // Set the run duration
                    var vid = new ValueID()
                    {
                        property = valveId,
                        propertyKey = PROPERTY_KEY_VALVE_RUN_DURATION,
                        endpoint = _endpoint.index,
                        commandClass = _cc.id
                    };

                    // The duration is written before the start so the run uses the newly chosen
                    // length; reversing the order would start the run with the previous duration.
                    await mapping.SetValue(vid, cc.ControlValue);

                    // Start the run
                    vid = new ValueID()
                    {
                        property = valveId,
                        propertyKey = PROPERTY_KEY_VALVE_RUN_START_STOP,
                        endpoint = _endpoint.index,
                        commandClass = _cc.id
                    };

                    await mapping.SetValue(vid, true);
                }
                else
                {
                    // Stop the run
                    var vid = new ValueID()
                    {
                        property = valveId,
                        propertyKey = PROPERTY_KEY_VALVE_RUN_START_STOP,
                        endpoint = _endpoint.index,
                        commandClass = _cc.id
                    };

                    await mapping.SetValue(vid, false);
                }
            }
        }
    }
}
