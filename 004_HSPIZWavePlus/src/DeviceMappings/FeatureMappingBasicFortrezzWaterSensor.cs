/*
 * Redirects a node's Basic command class reports to its Sensor Alarm handling and creates no
 * features of its own. Each Basic value update is rebuilt as a Sensor Alarm "state" update with
 * property key 5 and boolean values. It is then sent back through the device mapping, so whichever
 * mapping handles that class updates its feature.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingBasicFortrezzWaterSensor : FeatureMappingBase
    {
        public FeatureMappingBasicFortrezzWaterSensor(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) :
            base(network, node, endpoint, cc, valueIds)
        {
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            // Don't create anything 
        }

        public override List<int> GetFeatureRefs()
        {
            List<int> featRefs = new List<int>();
            return featRefs;
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            Logger.LogDebug("Treating Basic CC update as a Water Alarm Sensor update");

            ValueAddedOrUpdated vu2 = new ValueAddedOrUpdated();
            vu2.commandClass = (int)ECommandClass.SENSOR_ALARM;
            vu2.endpoint = vu.endpoint;
            vu2.property = "state";
            vu2.propertyKey = 5;
            if (vu.PrevValue != null)
            {
                // Any nonzero level counts as active, e.g. 255 becomes true and 0 becomes false. A
                // null value is left unset rather than converted.
                vu2.PrevValue = (Convert.ToInt32(vu.PrevValue) != 0);
            }
            if (vu.NewValue != null)
            {
                vu2.NewValue = (Convert.ToInt32(vu.NewValue) != 0);
            }
            // Dispatches through the whole device mapping rather than a specific feature, so the
            // rewritten update reaches the mapping registered for the alarm class.
            DeviceMapping.HandleValueUpdate(vu2);
        }
    }
}
