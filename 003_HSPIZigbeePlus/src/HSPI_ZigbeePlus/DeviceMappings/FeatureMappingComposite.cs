/*
 * Maps a composite expose, whose value is a nested object, to child mappings keyed by sub-property
 * name. Each call fans out to the children. Setup runs on every child, an incoming object is split
 * by key, and control events are routed by the sub-property stored in the target feature's extra
 * data. The children's commands are wrapped under the composite's own property.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HSPI_ZigbeePlus.Util;
using System;
using System.Collections.Generic;
using Utils = HSPI_ZigbeePlus.Util.Utils;

using Newtonsoft.Json.Linq;
using Zigbee2MqttNet.Models.Devices.Exposes;

namespace HSPI_ZigbeePlus.DeviceMappings
{
    internal class FeatureMappingComposite : FeatureMappingBase
    {
        private ExposeComposite _exposeComposite
        {
            get { return _expose as ExposeComposite; }
        }

        /// <summary>
        /// Keyed by sub-property, and entries may be null, which every loop here skips; a later
        /// feature with the same property replaces an earlier one.
        /// </summary>
        private Dictionary<string, FeatureMappingBase> _subFeatures = new Dictionary<string, FeatureMappingBase>();

        public FeatureMappingComposite(HsDevice dev, string ieeeAddress, ExposeComposite expose,
            ExposeSpecific specificParent) : base(ieeeAddress, expose, specificParent, null)
        {
            foreach (var subFeature in _exposeComposite.Features)
            {
                // Each child is built with this composite as its composite parent.
                _subFeatures[subFeature.Property] =
                    Create(dev, ieeeAddress, subFeature, specificParent, expose);
            }
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                foreach (var feat in _subFeatures.Values)
                {
                    // The children create their own HomeSeer features; this class adds none of its
                    // own.
                    feat?.CreateUpdateHsFeatures(dev, forceUpdate);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// The value is the nested object of the parent property, e.g. { "x": 0.3, "y": 0.4 }; each
        /// entry goes to the mapping of its sub-property.
        /// </summary>
        public override void UpdateFeatureValues(object value)
        {
            try
            {
                // Accepts either a dictionary or a JSON object, which is converted to a
                // dictionary; anything else is logged at debug level and ignored.
                var values = value as IDictionary<string, object> ?? (value as JObject)?.ToObject<Dictionary<string, object>>();
                if (values == null)
                {
                    Logger.LogDebug($"Cannot read value {value} of composite property {_expose.Property}.");
                    return;
                }
                foreach (var kv in values)
                {
                    // Null values and keys without a child mapping are skipped, so a partial
                    // object updates only the children it names.
                    if (kv.Value != null && _subFeatures.ContainsKey(kv.Key) && _subFeatures[kv.Key] != null)
                    {
                        _subFeatures[kv.Key].UpdateFeatureValues(kv.Value);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public override Dictionary<string, object> GetCommands(List<ControlEvent> controlEvents)
        {
            var payload = new Dictionary<string, object>();
            try
            {
                foreach (var controlEvent in controlEvents)
                {
                    var subProperty = Utils.GetExtraData(controlEvent.TargetRef, "subproperty");

                    // An event whose sub-property has no child is logged at trace level and left
                    // out of the payload.
                    if (_subFeatures.ContainsKey(subProperty) && _subFeatures[subProperty] != null)
                    {
                        payload[subProperty] = _subFeatures[subProperty].GetCommand(controlEvent);
                    }
                    else
                    {
                        Logger.LogTrace($"Cannot find subfeature mapping for subproperty={subProperty}.");
                    }
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }

            // The child commands are nested under the composite property, so a property color with
            // children x and y gives color holding x and y; the inner object is empty when nothing
            // matched and partial when an exception cut the loop short.
            return new Dictionary<string, object>()
            {
                {_expose.Property, payload}
            };
        }
    }
}
