/*
 * Base class for the objects that map one Zigbee2MQTT expose to a HomeSeer feature. Create picks
 * the subclass from the runtime type of the expose and returns null for any other type. The shared
 * helpers find an existing feature, or create a new one, by matching "property" extra data. For
 * children of a composite, that match uses "subproperty" instead. Subclasses supply feature
 * creation, value updates and GetCommand, and the default GetCommands wraps a single command value
 * under the expose's property name.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using Zigbee2MqttNet.Models.Devices.Exposes;
using HSPI_ZigbeePlus.Util;

namespace HSPI_ZigbeePlus.DeviceMappings
{
    internal abstract class FeatureMappingBase
    {
        protected const string ImagesStatusDir = "images/HomeSeer/status/";
        protected const double EPSILON = 0.001;

        protected ExposeGeneric _expose;
        protected ExposeComposite _compositeParent;
        protected ExposeSpecific _specificParent;
        protected string _ieeeAddress;
         
        protected static Controller _controller = Controller.GetInstance();
        protected static IHsController _hs = _controller.HS;
        
        /// <summary>
        /// Looks up this device's mapping in the controller by IEEE address each time it is read.
        /// No reference is held.
        /// </summary>
        protected DeviceMapping DeviceMapping => _controller.DeviceMappings[_ieeeAddress];

        public FeatureMappingBase(string ieeeAddress, ExposeGeneric expose, ExposeSpecific specificParent, ExposeComposite compositeParent)
        { 
            _expose = expose;
            _specificParent = specificParent;
            _ieeeAddress = ieeeAddress;
            _compositeParent = compositeParent;
        }

        public static FeatureMappingBase Create(HsDevice dev, string ieeeAddress, ExposeGeneric expose, ExposeSpecific specificParent = null, ExposeComposite compositeParent = null)
        {
            switch (expose)
            {
                case ExposeBinary b:
                    return new FeatureMappingBinary(dev, ieeeAddress, b, specificParent, compositeParent);
                case ExposeEnum e:
                    return new FeatureMappingEnum(dev, ieeeAddress, e, specificParent, compositeParent);
                case ExposeNumeric n:
                    return new FeatureMappingNumeric(dev, ieeeAddress, n, specificParent, compositeParent);
                case ExposeText t:
                    return new FeatureMappingText(dev, ieeeAddress, t, specificParent, compositeParent);
                case ExposeComposite c:
                    // A composite whose property is "color" gets its own colour mapping. Any other
                    // composite gets the generic composite mapping. Neither receives the
                    // compositeParent argument.
                    if (expose.Property == "color")
                    {
                        return new FeatureMappingColor(dev, ieeeAddress, c, specificParent);
                    }
                    return new FeatureMappingComposite(dev, ieeeAddress, c, specificParent);
            }
            return null;
        }

        public abstract void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate);
        public abstract void UpdateFeatureValues(object value);
        public virtual object GetCommand(ControlEvent cc)
        {
            return null;
        }
        /// <summary>
        /// Only the first control event is used, and any further events in the list are ignored.
        /// Example: one event whose GetCommand returns "ON" yields {expose.Property: "ON"}. A null
        /// or empty list, or a null command, returns null, so DeviceMapping adds nothing.
        /// </summary>
        public virtual Dictionary<string, object> GetCommands(List<ControlEvent> controlEvents)
        {
            if (controlEvents == null || controlEvents.Count<1)
            {
                return null;
            }
            var cv = GetCommand(controlEvents[0]);
            if (cv != null)
            {
                return new Dictionary<string, object> { { _expose.Property, cv } };
            }
            return null;
        }

        protected HsFeature FindHsFeature(HsDevice dev)
        {
            if (dev?.Features == null) return null;
            // A composite child stores its parent's name under "property", so it has to match on
            // "subproperty". Otherwise every child would match the first feature that carries the
            // parent's property.
            return dev.Features.Find(f => Utils.GetExtraData(f, (_compositeParent != null) ? "subproperty" : "property") == _expose.Property);
        }

        /// <summary>
        /// Tags the new feature with the extra data that FindHsFeature and DeviceMapping.GetCommand
        /// later look up. A composite child gets both the parent's property and its own
        /// subproperty. Returns the ref of the new feature.
        /// </summary>
        protected int CreateHsFeature(HsDevice dev, double defaultValue = 0)
        {
            PlugExtraData extraData = new PlugExtraData();
            extraData.AddNamed("ieee_address", _ieeeAddress);
            if (_compositeParent != null)
            {
                extraData.AddNamed("property", _compositeParent.Property);
                extraData.AddNamed("subproperty", _expose.Property);
            }
            else
            {
                extraData.AddNamed("property", _expose.Property);
            }

            string featureName = GetFeatureName();

            var newFeature = FeatureFactory.CreateFeature("ZigbeePlus", dev.Ref)
                .WithName(featureName)
                .WithLocation(dev.Location)
                .WithLocation2(dev.Location2)
                .WithExtraData(extraData)
                .WithMiscFlags(EMiscFlag.ShowValues)
                .WithDefaultValue(defaultValue)
                .PrepareForHs();

            int featRef = _hs.CreateFeatureForDevice(newFeature);
            Logger.LogInfo("Created " + featureName + " HS Feature for " + dev.Name);
            return featRef;
        }

        private string GetFeatureName()
        {
            if (_expose.Property == "linkquality")
            {
                return "Link Quality";
            }
            // Children of a composite get the parent's name as a prefix, so same-named children of
            // different parents stay distinct. Colour sub-features keep only their own name.
            if (_compositeParent != null && _compositeParent.Property != "color")
            {
                return Utils.SnakeCaseToTitleCase(_compositeParent.Property) + " " + Utils.SnakeCaseToTitleCase(_expose.Property);
            }
            return Utils.SnakeCaseToTitleCase(_expose.Property);
        }
    }
}
