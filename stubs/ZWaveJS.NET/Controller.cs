// Stand-in for the ZWaveJS.NET client library: the controller, its node list and its commands and events on the Z-Wave JS server.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using ZWaveJS.NET.Enums;

namespace ZWaveJS.NET
{
    /// <summary>The nodes the server reported, by id.</summary>
    public class NodesCollection
    {
        private readonly ConcurrentDictionary<int, ZWaveNode> _nodes = new ConcurrentDictionary<int, ZWaveNode>();

        public ZWaveNode[] AsArray() => _nodes.Values.OrderBy(n => n.id).ToArray();

        public ZWaveNode Get(int nodeId) => _nodes.TryGetValue(nodeId, out var n) ? n : null;

        internal void Set(ZWaveNode node) => _nodes[node.id] = node;

        internal void Remove(int nodeId) => _nodes.TryRemove(nodeId, out _);
    }

    public class Controller
    {
        public delegate void NodeAddedEvent(ZWaveNode node, InclusionResultArgs args);
        public delegate void NodeRemovedEvent(ZWaveNode node, RemoveNodeReason reason);
        public delegate void NodeFoundEvent(int nodeId);
        public delegate void InclusionStartedEvent(bool secure);
        public delegate void ControllerEvent();
        public delegate void RebuildRoutesProgressEvent(RebuildRoutesProgressArgs args);
        public delegate void RebuildRoutesDoneEvent(RebuildRoutesDoneArgs args);

        public event NodeAddedEvent NodeAdded;
        public event NodeRemovedEvent NodeRemoved;
        public event NodeFoundEvent NodeFound;
        public event InclusionStartedEvent InclusionStarted;
        public event ControllerEvent InclusionStopped;
        public event ControllerEvent ExclusionStarted;
        public event ControllerEvent ExclusionStopped;
        public event RebuildRoutesProgressEvent RebuildRoutesProgress;
        public event RebuildRoutesDoneEvent RebuildRoutesDone;

        private readonly Driver _driver;
        private InclusionUserCallbacks _callbacks;
        private Action<int, int> _backupProgress, _convertProgress, _restoreProgress;

        public long homeId { get; private set; }
        public int ownNodeId { get; private set; }
        public DeviceConfig deviceConfig { get; private set; }
        public NodesCollection Nodes { get; } = new NodesCollection();

        /// <param name="known">the nodes of the controller before a reconnect: their objects (and their handlers) are kept, with the new state</param>
        internal Controller(Driver driver, JObject state, JArray nodes, NodesCollection known)
        {
            _driver = driver;
            homeId = (long?)state["homeId"] ?? 0;
            ownNodeId = (int?)state["ownNodeId"] ?? 0;
            deviceConfig = state["deviceConfig"]?.ToObject<DeviceConfig>() ?? new DeviceConfig { label = "Z-Wave Controller" };
            foreach (JObject n in nodes)
            {
                var node = known?.Get((int)n["nodeId"]);
                if (node != null) node.Update(n);
                Nodes.Set(node ?? new ZWaveNode(driver, n));
            }
        }

        internal void HandleEvent(JObject ev)
        {
            var name = (string)ev["event"];
            if ((string)ev["source"] == "node")
            {
                var node = Nodes.Get((int)ev["nodeId"]);
                node?.HandleEvent(name, ev);
                return;
            }
            if ((string)ev["source"] != "controller") return;
            switch (name)
            {
                case "node added":
                    {
                        var node = new ZWaveNode(_driver, (JObject)ev["node"]);
                        Nodes.Set(node);
                        NodeAdded?.Invoke(node, ev["result"]?.ToObject<InclusionResultArgs>() ?? new InclusionResultArgs());
                        break;
                    }
                case "node removed":
                    {
                        var id = (int)ev["node"]["nodeId"];
                        var node = Nodes.Get(id) ?? new ZWaveNode(_driver, (JObject)ev["node"]);
                        Nodes.Remove(id);
                        NodeRemoved?.Invoke(node, (RemoveNodeReason)((int?)ev["reason"] ?? 0));
                        break;
                    }
                case "node found":
                    NodeFound?.Invoke((int)ev["node"]["nodeId"]);
                    break;
                case "inclusion started":
                    InclusionStarted?.Invoke(((int?)ev["strategy"] ?? 0) != (int)InclusionStrategy.Insecure);
                    break;
                case "inclusion stopped":
                    InclusionStopped?.Invoke();
                    break;
                case "inclusion aborted":
                    _callbacks?.abort?.Invoke();
                    break;
                case "exclusion started":
                    ExclusionStarted?.Invoke();
                    break;
                case "exclusion stopped":
                    ExclusionStopped?.Invoke();
                    break;
                case "rebuild routes progress":
                    RebuildRoutesProgress?.Invoke(RebuildRoutesProgressArgs.From<RebuildRoutesProgressArgs>((JObject)ev["progress"]));
                    break;
                case "rebuild routes done":
                    RebuildRoutesDone?.Invoke(RebuildRoutesProgressArgs.From<RebuildRoutesDoneArgs>((JObject)ev["result"]));
                    break;
                case "grant security classes":
                    {
                        var requested = ev["requested"].ToObject<InclusionGrant>();
                        var cb = _callbacks?.grantSecurityClasses;
                        // The callback may wait for the user, so it runs off the event thread.
                        Task.Run(async () =>
                        {
                            var grant = cb != null ? cb(requested) : requested;
                            await _driver.Command("controller.grant_security_classes", new JObject { ["inclusionGrant"] = JObject.FromObject(grant) });
                        });
                        break;
                    }
                case "validate dsk and enter pin":
                    {
                        var dsk = (string)ev["dsk"];
                        var cb = _callbacks?.validateDSKAndEnterPIN;
                        Task.Run(async () =>
                        {
                            var pin = cb != null ? cb(dsk) : "";
                            await _driver.Command("controller.validate_dsk_and_enter_pin", new JObject { ["pin"] = pin ?? "" });
                        });
                        break;
                    }
                case "nvm backup progress":
                    _backupProgress?.Invoke((int)ev["bytesRead"], (int)ev["total"]);
                    break;
                case "nvm convert progress":
                    _convertProgress?.Invoke((int)ev["bytesRead"], (int)ev["total"]);
                    break;
                case "nvm restore progress":
                    _restoreProgress?.Invoke((int)ev["bytesWritten"], (int)ev["total"]);
                    break;
            }
        }

        private static CMDResult Started(JObject msg)
        {
            var r = Driver.ToResult(msg, o => (bool?)o["success"] ?? true);
            if (r.Success && !(bool)r.ResultPayload)
                return CMDResult.Fail("", "The controller did not start the operation");
            return r;
        }

        public async Task<CMDResult> BeginInclusion(InclusionOptions options)
        {
            _callbacks = options.userCallbacks;
            var o = new JObject { ["strategy"] = (int)options.strategy };
            if (options.forceSecurity.HasValue) o["forceSecurity"] = options.forceSecurity.Value;
            return Started(await _driver.Command("controller.begin_inclusion", new JObject { ["options"] = o }));
        }

        public async Task<CMDResult> StopInclusion()
        {
            return Started(await _driver.Command("controller.stop_inclusion", null));
        }

        public async Task<CMDResult> BeginExclusion(ExclusionStrategy strategy = ExclusionStrategy.ExcludeOnly)
        {
            return Started(await _driver.Command("controller.begin_exclusion", new JObject { ["options"] = new JObject { ["strategy"] = (int)strategy } }));
        }

        public async Task<CMDResult> StopExclusion()
        {
            return Started(await _driver.Command("controller.stop_exclusion", null));
        }

        public async Task<CMDResult> ProvisionSmartStartNode(SmartStartProvisioningEntry entry)
        {
            var e = new JObject
            {
                ["dsk"] = entry.dsk,
                ["securityClasses"] = new JArray(entry.securityClasses.Select(s => (int)s)),
                ["status"] = (int)entry.status,
                ["protocol"] = (int)entry.protocol,
            };
            return Driver.ToResult(await _driver.Command("controller.provision_smart_start_node", new JObject { ["entry"] = e }));
        }

        public async Task<CMDResult> UnprovisionSmartStartNode(string dsk)
        {
            return Driver.ToResult(await _driver.Command("controller.unprovision_smart_start_node", new JObject { ["dskOrNodeId"] = dsk }));
        }

        public async Task<CMDResult> RemoveFailedNode(int nodeId)
        {
            return Driver.ToResult(await _driver.Command("controller.remove_failed_node", new JObject { ["nodeId"] = nodeId }));
        }

        public async Task<CMDResult> RebuildNodeRoutes(int nodeId)
        {
            return Driver.ToResult(await _driver.Command("controller.rebuild_node_routes", new JObject { ["nodeId"] = nodeId }), o => (bool?)o["success"] ?? false);
        }

        public async Task<CMDResult> BeginRebuildingRoutes(RebuildRoutesOptions options)
        {
            return Started(await _driver.Command("controller.begin_rebuilding_routes", new JObject { ["options"] = JObject.FromObject(options ?? new RebuildRoutesOptions()) }));
        }

        public async Task<CMDResult> StopRebuildingRoutes()
        {
            return Started(await _driver.Command("controller.stop_rebuilding_routes", null));
        }

        public async Task<CMDResult> GetAssociationGroups(int nodeId, int endpoint)
        {
            return Driver.ToResult(await _driver.Command("controller.get_association_groups", new JObject { ["nodeId"] = nodeId, ["endpoint"] = endpoint }),
                o => ((JObject)o["groups"] ?? new JObject()).Properties().ToDictionary(p => Convert.ToInt32(p.Name), p => p.Value.ToObject<AssociationGroup>()));
        }

        public async Task<CMDResult> GetAssociations(int nodeId, int endpoint)
        {
            return Driver.ToResult(await _driver.Command("controller.get_associations", new JObject { ["nodeId"] = nodeId, ["endpoint"] = endpoint }),
                o => ((JObject)o["associations"] ?? new JObject()).Properties().ToDictionary(p => Convert.ToInt32(p.Name), p => p.Value.ToObject<AssociationAddress[]>()));
        }

        public async Task<CMDResult> AddAssociations(AssociationAddress source, int group, AssociationAddress[] associations)
        {
            return Driver.ToResult(await _driver.Command("controller.add_associations", Associations(source, group, associations)));
        }

        public async Task<CMDResult> RemoveAssociations(AssociationAddress source, int group, AssociationAddress[] associations)
        {
            return Driver.ToResult(await _driver.Command("controller.remove_associations", Associations(source, group, associations)));
        }

        private static JObject Associations(AssociationAddress source, int group, AssociationAddress[] associations)
        {
            var o = new JObject { ["nodeId"] = source.nodeId, ["group"] = group, ["associations"] = JArray.FromObject(associations) };
            if (source.endpoint.HasValue) o["endpoint"] = source.endpoint.Value;
            return o;
        }

        public async Task<CMDResult<byte[]>> BackupNVMRaw(Action<int, int> progress)
        {
            _backupProgress = progress;
            try
            {
                return Driver.ToTypedResult(await _driver.Command("controller.backup_nvm_raw", null), o => Convert.FromBase64String((string)o["nvmData"]));
            }
            finally
            {
                _backupProgress = null;
            }
        }

        public async Task<CMDResult> RestoreNVM(byte[] data, Action<int, int> convertProgress, Action<int, int> restoreProgress)
        {
            _convertProgress = convertProgress;
            _restoreProgress = restoreProgress;
            try
            {
                return Driver.ToResult(await _driver.Command("controller.restore_nvm", new JObject { ["nvmData"] = Convert.ToBase64String(data) }));
            }
            finally
            {
                _convertProgress = null;
                _restoreProgress = null;
            }
        }
    }
}
