/*
 * Maps one Z-Wave command class on one node endpoint to HomeSeer features. It also locates, tags
 * and creates those features. Every feature it creates or adopts carries named extra data (home
 * id, node id, endpoint index, command class id, and optionally a property and property key). The
 * finders match on that same data, which is how a mapping finds its features again after a
 * restart. Subclasses implement CreateUpdateHsFeatures and GetFeatureRefs and override whichever
 * event handlers they need. The base versions of those handlers do nothing and report no command
 * or poll.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using Newtonsoft.Json.Linq;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal abstract class FeatureMappingBase
    {
        public const string ImagesStatusDir = "images/HomeSeer/status/";
        protected const double EPSILON = 0.001; // For comparing difference
        /// <summary>
        /// Static, so one controller handle is fetched once and shared by every mapping instance.
        /// </summary>
        protected static IHsController _hs = Controller.GetInstance().HS;
        protected NetworkController _network;
        protected CommandClass _cc;
        protected List<ValueID> _valueIds;
        protected Endpoint _endpoint;
        protected ZWaveNode _node;
        protected bool _multiEndpoints;

        public int CommandClassId => _cc?.id ?? 0;

        public string CommandClassName => _cc?.name ?? "";

        /// <summary>
        /// Resolves the owning device mapping through the network by node id, so a subclass can
        /// hand a rewritten value update back to the whole device.
        /// </summary>
        protected DeviceMapping DeviceMapping => _network.DeviceMappings[_node.id];

        public FeatureMappingBase(NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds)
        {
            _network = network;
            _node = node;
            _endpoint = endpoint;
            _cc = cc;
            _valueIds = valueIds;
            // A null node or endpoint array makes the lifted comparison false, so such a node is
            // treated as single-endpoint.
            _multiEndpoints = _node?.endpoints?.Length > 1;
        }

        public abstract void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate);

        public abstract List<int> GetFeatureRefs();

        public virtual void HandleNotification(JObject args)
        {
        }

        public virtual void HandleValueNotification(ValueNotificationArgs vn)
        {
        }

        public virtual void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
        }

        public virtual void HandleMetadataUpdate(MetadataUpdatedArgs mu)
        {
        }

        public virtual void HandleNodeAwake()
        {
        }

        /// <summary>
        /// Default for mappings with no controllable value: a null pair means no command is sent.
        /// </summary>
        public virtual Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            return null;
        }

        public virtual Task HandleControlRequest(ControlEvent cc)
        {
            return Task.CompletedTask;
        }
        public virtual ValueID GetValueIdForPolling(int featRef)
        {
            return null;
        }

        /// <summary>
        /// Default result false reports that this mapping did not handle the poll.
        /// </summary>
        public virtual Task<bool> HandlePollingRequest(int featRef)
        {
            return Task.FromResult(false);
        }

        /// <summary>
        /// Returns the first feature whose extra data matches this mapping's home, node, endpoint
        /// and command class. An empty property or propertyKey acts as a wildcard, so
        /// FindHsFeature(dev) matches any feature of this class. Returns null when dev or its
        /// feature list is null, or when nothing matches.
        /// </summary>
        protected HsFeature FindHsFeature(HsDevice dev, string property = "", string propertyKey = "")
        {
            return dev?.Features?.Find(delegate (HsFeature f)
            {
                if (f.GetExtraData("home_id") == _network.ZWaveHomeIdAsHex)
                {
                    if (f.GetExtraData("node_id") == _node.id.ToString())
                    {
                        if (f.GetExtraData("endpoint") == _endpoint.index.ToString())
                        {
                            if (f.GetExtraData("cc_id") == _cc.id.ToString())
                            {
                                if (string.IsNullOrEmpty(property) || f.GetExtraData("property") == property)
                                {
                                    if (string.IsNullOrEmpty(propertyKey) || f.GetExtraData("property_key") == propertyKey)
                                    {
                                        return true;
                                    }
                                }
                            }
                        }
                    }
                }
                return false;
            });
        }

        /// <summary>
        /// Same identity match as FindHsFeature without the property filters. Returns an empty list
        /// rather than null, so callers can iterate without checks.
        /// </summary>
        protected List<HsFeature> FindAllHsFeature(HsDevice dev)
        {
            if (dev?.Features == null)
            {
                return new List<HsFeature>();
            }

            return dev.Features.FindAll(delegate (HsFeature f)
            {
                if (f.GetExtraData("home_id") == _network.ZWaveHomeIdAsHex)
                {
                    if (f.GetExtraData("node_id") == _node.id.ToString())
                    {
                        if (f.GetExtraData("endpoint") == _endpoint.index.ToString())
                        {
                            if (f.GetExtraData("cc_id") == _cc.id.ToString())
                            {
                                return true;
                            }
                        }
                    }
                }
                return false;
            });
        }

        /// <summary>
        /// Writes exactly the keys the finders compare. Property and property_key are omitted when
        /// empty, so such a feature is found only by a wildcard search on those fields.
        /// </summary>
        private PlugExtraData CreatePlugExtraDataForFeature(string property = "", string propertyKey = "")
        {
            PlugExtraData plugExtraData = new PlugExtraData();
            plugExtraData.AddNamed("home_id", _network.ZWaveHomeIdAsHex);
            plugExtraData.AddNamed("node_id", _node.id.ToString());
            plugExtraData.AddNamed("endpoint", _endpoint.index.ToString());
            plugExtraData.AddNamed("cc_id", _cc.id.ToString());
            if (!string.IsNullOrEmpty(property))
            {
                plugExtraData.AddNamed("property", property);
            }
            if (!string.IsNullOrEmpty(propertyKey))
            {
                plugExtraData.AddNamed("property_key", propertyKey);
            }

            return plugExtraData;
        }

        /// <summary>
        /// Creates a feature under dev and returns its HomeSeer ref. The address joins the hex home
        /// id and the node id padded to three digits, e.g. node 7 gives "&lt;homeId&gt;-007". On a
        /// node with more than one endpoint, endpoint 2 turns "Battery Level" into "Battery Level
        /// #2", so sibling endpoints stay distinguishable.
        /// </summary>
        protected int CreateHsFeature(HsDevice dev, string featureName, double defaultValue, string property = "", string propertyKey = "")
        {
            string addr = _network.ZWaveHomeIdAsHex + "-" + _node.id.ToString("D3");
            PlugExtraData plugExtraData = CreatePlugExtraDataForFeature(property, propertyKey);
            string name = featureName;
            if (_multiEndpoints)
            {
                name += $" #{_endpoint.index}";
            }

            var data = FeatureFactory
                .CreateFeature("ZWavePlus", dev.Ref)
                .WithName(name)
                .WithLocation(dev.Location)
                .WithLocation2(dev.Location2)
                .WithAddress(addr)
                .WithExtraData(plugExtraData)
                .WithMiscFlags(EMiscFlag.SetDoNotLog)
                .WithDefaultValue(defaultValue)
                .PrepareForHs();

            int featRef = _hs.CreateFeatureForDevice(data);
            Logger.LogInfo($"Created {featureName} HS Feature for {dev.Name}");

            return featRef;
        }

        /// <summary>
        /// Looks up a feature created in the older layout by its node, endpoint and class
        /// coordinates. If it still exists, the feature is re-tagged with the new extra data so
        /// FindHsFeature matches it from now on. Its controls and graphics are cleared for the
        /// caller to rebuild. The looked-up ref is returned whether or not the rewrite ran, so
        /// callers test it before adopting it.
        /// </summary>
        protected int UpdateLegacyHsFeature(HsDevice dev, string featureName, string property = "", string propertyKey = "",
            int ccsType = -1, int ccsSubtype = -1, int ccsScale = -1)
        {
            int featRef = LegacyPlugin.FindLegacyFeatureRef(dev.Ref, _network.ZWaveHomeIdAsHex, _node.id, _endpoint.index, _cc.id, ccsType, ccsSubtype, ccsScale);
            if ((featRef > 0) && _hs.DoesRefExist(featRef))
            {
                PlugExtraData plugExtraData = CreatePlugExtraDataForFeature(property, propertyKey);
                string name = (string)_hs.GetPropertyByRef(featRef, EProperty.Name);
                Logger.LogInfo("Updating Legacy Z-Wave Feature {0} named '{1}' to new format.", featRef, name);
                _hs.UpdatePropertyByRef(featRef, EProperty.PlugExtraData, plugExtraData);
                _hs.UpdatePropertyByRef(featRef, EProperty.Interface, "ZWavePlus");
                _hs.ClearStatusControlsByRef(featRef);
                _hs.ClearStatusGraphicsByRef(featRef);
                _hs.UpdatePropertyByRef(featRef, EProperty.DisplayErrorValues, 4D);
            }
            return featRef;
        }
    }
}
