/*
 * Maps the humidity control mode value of a node endpoint onto one HomeSeer feature, with a button
 * and a status graphic per mode. CreateUpdateHsFeatures reads the mode's state list from cached
 * metadata and creates the feature from the cached value if needed. It rebuilds the buttons and
 * graphics when the plugin version changes or an update is forced. Pushed value updates set the
 * feature value, a button press becomes a write to the mode value, and polling requests that same
 * value.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using ZWaveJS.NET;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingHumidityControlMode : FeatureMappingBase
    {
        /// <summary>
        /// Property name that selects the mode value among the node's value IDs and also serves as
        /// the key the feature is found and created by.
        /// </summary>
        private const string PROPERTY_MODE = "mode";

        private int _featRef;

        public FeatureMappingHumidityControlMode(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds)
            : base(network, node, endpoint, cc, valueIds)
        {
            _featRef = FindHsFeature(dev, PROPERTY_MODE, "")?.Ref ?? 0;
        }

        /// <summary>
        /// Fills label and states from cached metadata only where they are present, so the caller's
        /// defaults survive missing metadata or an exception, which is logged.
        /// </summary>
        private void GetValueMetada(ValueID vid, ref string label, ref Dictionary<string, string> states)
        {
            try
            {
                // Get the value metada
                var metadata = _node.GetValueMetadataFromCache(vid, 20);

                if (metadata != null)
                {
                    if (!string.IsNullOrEmpty(metadata.label))
                        label = metadata.label;

                    if (metadata.states != null)
                        states = metadata.states;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            foreach (var vid in _valueIds)
            {
                try
                {
                    var property = Convert.ToString(vid.property);

                    // Only the mode value feeds this feature; the command class's other value IDs
                    // are skipped.
                    if (property != PROPERTY_MODE)
                        continue;

                    // Get global definition of value
                    var label = string.Empty;
                    Dictionary<string, string> states = null;
                    GetValueMetada(vid, ref label, ref states);

                    // Create a new feature if necessary
                    if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                    {
                        // A missing cached value starts the feature at 0.
                        var value = _node.GetValueFromCache<double>(vid, 2);
                        _featRef = CreateHsFeature(dev, "Humidity Control Mode", value ?? 0, PROPERTY_MODE, "");
                    }

                    // Update the device if the plugin has been updated since this device was last updated
                    var lastUpdated = Utils.GetDeviceVersion(_featRef);

                    // Without a state list nothing is rebuilt and no version is stored, so a later
                    // call that finds metadata will still rebuild.
                    if (states != null && ((lastUpdated == null || lastUpdated < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate))
                    {
                        _hs.ClearStatusControlsByRef(_featRef);
                        _hs.ClearStatusGraphicsByRef(_featRef);

                        if (states != null)
                        {
                            foreach (var s in states)
                            {
                                var sLabel = s.Value;
                                // State keys must be numeric strings; a non-numeric key throws,
                                // the catch below logs it, and because no version gets stored the
                                // rebuild runs again on the next call.
                                var sValue = Convert.ToDouble(s.Key);

                                // Add status control
                                var sc = new StatusControl(EControlType.Button) { Label = sLabel, TargetValue = sValue };
                                // The button's target value is the state key, so a press sends
                                // that number back through GetCommandValue.
                                _hs.AddStatusControlToFeature(_featRef, sc);

                                // Add status graphic
                                var img = GetImage(sValue);
                                var sg = new StatusGraphic(img, sValue, sLabel);
                                _hs.AddStatusGraphicToFeature(_featRef, sg);
                            }
                        }

                        // Setup feature type
                        Utils.SetDeviceType(_featRef, EApiType.Feature, 0, 0, "", CommandClassName);
                        Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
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
            var refs = new List<int>();

            if (_featRef > 0)
                refs.Add(_featRef);

            return refs;
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            // Updates are dropped until a feature exists.
            if (_featRef > 0)
            {
                var property = Convert.ToString(vu.property);

                if (property == PROPERTY_MODE)
                {
                    var value = Convert.ToDouble(vu.NewValue);
                    _hs.UpdateFeatureValueByRef(_featRef, value);
                }
            }
        }

        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            // Writes the pressed control's value to the mode property on this endpoint and command
            // class.
            return Tuple.Create(new ValueID { property = PROPERTY_MODE, endpoint = _endpoint.index, commandClass = _cc.id }, (object)cc.ControlValue);
        }

        public override ValueID GetValueIdForPolling(int featRef)
        {
            // Returns null for any reference this mapping does not own.
            if (featRef == _featRef)
                return new ValueID { commandClass = _cc.id, endpoint = _endpoint.index, property = PROPERTY_MODE };

            return null;
        }

        /// <summary>
        /// Chooses the image by mode number: 0 gives off, 1 or 2 gives water, 3 gives on, and any
        /// other value gives no status.
        /// </summary>
        private string GetImage(double value)
        {
            if (value == 0.0)
                return "images/HomeSeer/status/off.gif";
            if (value == 1.0 || value == 2.0)
                return "images/HomeSeer/status/water.gif";
            if (value == 3.0)
                return "images/HomeSeer/status/on.gif";

            return "images/HomeSeer/status/nostatus.gif";
        }
    }
}
