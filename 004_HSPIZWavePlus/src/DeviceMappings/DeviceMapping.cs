/*
 * Binds one Z-Wave JS node to one HomeSeer device and its features, and routes traffic between the
 * two. The constructor finds an existing HS device and its Node Status feature by matching the
 * home_id and node_id extra data. Init subscribes to node lifecycle events. Once the node is
 * ready, InitInternal loads the node's defined value IDs and builds one feature mapping per
 * endpoint and command class in _features. It then subscribes to value events, which are
 * dispatched to those mappings by endpoint and CC id. CreateUpdateHsDevice creates or converts the
 * HS device and then asks every mapping to create its features. The remaining public methods wrap
 * single node or controller commands in TaskUtils.WaitCmdAsync with a timeout, log any failure and
 * return false, an empty result or a failed ZWaveJsCmdResult instead of throwing.
 */
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using ZWaveJS.NET;
using ZWaveJS.NET.Enums;

namespace HSPI_ZWavePlus.DeviceMappings
{
	internal class DeviceMapping
	{
		/// <summary>
		/// Static, so it is fetched once from the Controller singleton when the class is first used
		/// and shared by every DeviceMapping instance.
		/// </summary>
		private static readonly HomeSeer.PluginSdk.IHsController _hs = Controller.GetInstance().HS;

		/// <summary>
		/// Timeout for most node commands. Longer jobs pick their own: Reinterview and
		/// RemoveFailedNode wait 10 minutes, firmware update 60, abort 1, and association and
		/// per-slot user code reads 2 seconds.
		/// </summary>
		public static readonly TimeSpan DefaultTimeoutForNodeCmd = TimeSpan.FromSeconds(20);

		public delegate void ReadyEvent(DeviceMapping deviceMapping);

		/// <summary>
		/// Raised at the end of every InitInternal run. That run happens from Init when the node is
		/// already ready and again on each NodeReady event, so subscribers can see it more than
		/// once for the same mapping.
		/// </summary>
		public event ReadyEvent Ready;

		/// <summary>
		/// Generic event names raised through HS with the parameters home id hex, node id and HS
		/// device ref, in that order.
		/// </summary>
		public const string GENERIC_EVENT_NODE_AWAKE = "ZWavePlus.NodeAwake";

		public const string GENERIC_EVENT_NODE_ASLEEP = "ZWavePlus.NodeAsleep";

		/// <summary>
		/// Stored under the "property" extra data key of the Node Status feature; it is one of the
		/// three keys the constructor uses to find that feature again after a restart.
		/// </summary>
		public const string NODE_STATUS_FEATURE_PROPERTY = "node status";

		/// <summary>
		/// Outcome of CreateUpdateHsDevice; a later step can overwrite an earlier one, for example
		/// a conversion whose new ref does not exist falls through to Created.
		/// </summary>
		public enum ECreateUpdateResult
		{
			Unknown,
			ConvertedLegacy,
			Updated,
			Created
		}

		private NetworkController _network;

		private ZWaveNode _zwaveNode;
		/// <summary>
		/// Outer key is the endpoint index and inner key is the command class id, so there is at
		/// most one mapping per endpoint and CC. Every value, notification and control event is
		/// routed by looking up both keys; events with no entry are dropped.
		/// </summary>
		private Dictionary<int, Dictionary<int, FeatureMappingBase>> _features = [];
		/// <summary>
		/// User slot id to alias, persisted as JSON in the network ini setting
		/// "{NodeId}#user_code_aliases".
		/// </summary>
		private Dictionary<int, string> _userCodeAliases = [];
		/// <summary>
		/// Empty until InitInternal succeeds, so the config page, user code count and user code
		/// listing return nothing for a node that has not become ready.
		/// </summary>
		private List<ValueID> _definedValues = [];
		/// <summary>
		/// Zero means no HS device has been found or created yet; several methods test for a value
		/// greater than 0 before touching HS.
		/// </summary>
		private int _hsDeviceRef;
		/// <summary>
		/// Cached HS device with features. Name and location properties, FullName and
		/// GetFeatureName read only this cache, so it must be reloaded after features are added.
		/// </summary>
		private HsDevice _hsDeviceAndFeatures;
		/// <summary>
		/// Zero until the feature is found in the constructor or created in
		/// CreateUpdateNodeStatusFeature; while zero, status updates are silently skipped.
		/// </summary>
		private int _hsFeatureRefNodeStatus;
		private DeviceConfigPage _configPage;

		/// <summary>
		/// Prefers the HS device's location and name once the device has a name, otherwise falls
		/// back to the node's own name.
		/// </summary>
		public string FullName => GetFullName();
		public string ShortName => GetShortName();
		public string HsDeviceName => _hsDeviceAndFeatures?.Name ?? "";
		public string HsDeviceLocation => _hsDeviceAndFeatures?.Location ?? "";
		public string HsDeviceLocation2 => _hsDeviceAndFeatures?.Location2 ?? "";
		public int HsDeviceRef => _hsDeviceRef;
		/// <summary>
		/// Dereferences _zwaveNode without a null check, so the node must be set before this is
		/// read; the constructor already relies on this for the lookup and the alias key.
		/// </summary>
		public int NodeId => _zwaveNode.id;
		public string ZWaveHomeIdAsHex => _network.ZWaveHomeIdAsHex;
		public ZWaveNode ZWaveNode => _zwaveNode;
		/// <summary>
		/// The null-conditional comparison gives false when endpoints is null, and a node with
		/// exactly one endpoint also counts as single-endpoint.
		/// </summary>
		public bool IsMultiEndpoint => _zwaveNode?.endpoints?.Length > 1;

		public DeviceMapping(NetworkController network, ZWaveNode zwaveNode)
		{
			this._network = network;
			this._zwaveNode = zwaveNode;

			// Lists the HS refs registered to the ZWavePlus interface and takes the first whose
			// home_id and node_id extra data match this node. When nothing matches, Find returns
			// the int default 0, which leaves the mapping without a device.
			var refsForHS = _hs.GetRefsByInterface("ZWavePlus", true);
			_hsDeviceRef = refsForHS.Find((r) =>
			{
				return Utils.GetExtraData(r, "home_id") == _network.ZWaveHomeIdAsHex && Utils.GetExtraData(r, "node_id") == NodeId.ToString();
			});
			if (_hsDeviceRef > 0)
			{
				_hsDeviceAndFeatures = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);
				// The Node Status feature is identified by all three extra data values. If it is
				// not found, the ref stays 0 until CreateUpdateNodeStatusFeature creates it.
				var featureNodeStatusEntry = _hsDeviceAndFeatures.Features.Find(f =>
				{
					return Utils.GetExtraData(f, "home_id") == _network.ZWaveHomeIdAsHex &&
						   Utils.GetExtraData(f, "node_id") == NodeId.ToString() &&
						   Utils.GetExtraData(f, "property") == NODE_STATUS_FEATURE_PROPERTY;
				});
				if (featureNodeStatusEntry != null)
					_hsFeatureRefNodeStatus = featureNodeStatusEntry.Ref;
			}

			// The page object keeps a reference to this mapping; its content is produced later by
			// GetConfigPage from the CONFIGURATION value IDs.
			_configPage = new DeviceConfigPage(this);

			// Aliases are read here rather than in Init, so GetUserCodeAlias works before the node
			// becomes ready.
			LoadUserCodeAliases();
		}

		/// <summary>
		/// Subscribes to node lifecycle events. Each handler is removed before it is added, so
		/// calling Init again never attaches a handler twice.
		/// </summary>
		public void Init()
		{
			_zwaveNode.NodeInterviewCompleted -= NodeInterviewCompletedEventHandler;
			_zwaveNode.NodeInterviewCompleted += NodeInterviewCompletedEventHandler;
			_zwaveNode.NodeReady -= NodeReadyEventHandler;
			_zwaveNode.NodeReady += NodeReadyEventHandler;
			_zwaveNode.NodeAwake -= NodeAwakeEventHandler;
			_zwaveNode.NodeAwake += NodeAwakeEventHandler;
			_zwaveNode.NodeAsleep -= NodeAsleepEventHandler;
			_zwaveNode.NodeAsleep += NodeAsleepEventHandler;
			_zwaveNode.NodeAlive -= NodeAliveEventHandler;
			_zwaveNode.NodeAlive += NodeAliveEventHandler;
			_zwaveNode.NodeDead -= NodeDeadEventHandler;
			_zwaveNode.NodeDead += NodeDeadEventHandler;

			// A node that is already ready is built now; otherwise the build waits for the
			// NodeReady event, which calls InitInternal.
			if (_zwaveNode.ready) InitInternal();
		}

		/// <summary>
		/// Builds the feature mappings and wires the value events; it can run repeatedly, once per
		/// ready notification.
		/// </summary>
		private void InitInternal()
		{
			// Reloads the HS device so the mappings below are created against current features
			// rather than the copy taken in the constructor.
			if (_hsDeviceRef > 0) _hsDeviceAndFeatures = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);

			//
			// get available value IDs
			//
			ZWaveJsCmdResult valueIDsResult = Task.Run(async () =>
			{
				// Blocks the calling thread until the async command finishes or the 20 second
				// timeout passes; Task.Run keeps the await off the caller's synchronization
				// context.
				return await TaskUtils.WaitCmdAsync(_zwaveNode.GetDefinedValueIDs(), DefaultTimeoutForNodeCmd);
			}).GetAwaiter().GetResult();
			if (valueIDsResult.Success)
			{
				// On failure the previous list is kept (empty on the first run), so the mappings
				// below are created with no value IDs.
				_definedValues = (valueIDsResult.ResultPayload as ValueID[]).ToList();
			}
			else
			{
				Logger.LogWarning($"{FullName}: failed to get defined value IDs; {valueIDsResult.Message}");
			}

			//
			// Create supported command classes feature mappings
			//
			if (_zwaveNode.endpoints != null)
			{
				// Existing per-endpoint dictionaries are reused, so a rebuild replaces the mapping
				// for each CC it recreates but keeps entries for CCs that yield no new mapping.
				foreach (var ept in _zwaveNode.endpoints)
				{
					if (!_features.ContainsKey(ept.index))
						_features[ept.index] = [];

					foreach (var cc in ept.commandClasses)
					{
						// Each mapping receives only the value IDs of its own CC on its own
						// endpoint.
						var ccValueIds = _definedValues.Where(v => v.commandClass == cc.id && v.endpoint == ept.index).ToList();
						FeatureMappingBase featMapping = null;
						// Command classes not listed here get no mapping. SWITCH_MULTILEVEL is
						// skipped for nodes matching IsHSM200, and BASIC is mapped only for the
						// two Fortrezz water sensor checks.
						switch ((ECommandClass)cc.id)
						{
							case ECommandClass.SWITCH_BINARY:
								featMapping = new FeatureMappingBinarySwitch(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.SWITCH_MULTILEVEL:
								if (!_zwaveNode.IsHSM200())
									featMapping = new FeatureMappingMultilevelSwitch(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.CENTRAL_SCENE:
								featMapping = new FeatureMappingCentralScene(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.SENSOR_BINARY:
								featMapping = new FeatureMappingBinarySensor(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.SENSOR_MULTILEVEL:
								featMapping = new FeatureMappingMultilevelSensor(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.NOTIFICATION:
								featMapping = new FeatureMappingNotification(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.BATTERY:
								featMapping = new FeatureMappingBattery(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.SWITCH_COLOR:
								featMapping = new FeatureMappingColorSwitch(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.DOOR_LOCK:
								featMapping = new FeatureMappingDoorLock(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;

							case ECommandClass.DOOR_LOCK_LOGGING:
								featMapping = new FeatureMappingDoorLockLogging(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.THERMOSTAT_MODE:
								featMapping = new FeatureMappingThermostatMode(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.THERMOSTAT_FAN_MODE:
								featMapping = new FeatureMappingThermostatFanMode(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.THERMOSTAT_OPERATING_STATE:
								featMapping = new FeatureMappingThermostatOperatingState(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.THERMOSTAT_FAN_STATE:
								featMapping = new FeatureMappingThermostatFanState(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.THERMOSTAT_SETPOINT:
								featMapping = new FeatureMappingThermostatSetpoint(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.METER:
								featMapping = new FeatureMappingMeter(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.INDICATOR:
								featMapping = new FeatureMappingIndicator(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.BARRIER_OPERATOR:
								featMapping = new FeatureMappingBarrierOperator(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.SOUND_SWITCH:
								featMapping = new FeatureMappingSoundSwitch(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.IRRIGATION:
								featMapping = new FeatureMappingIrrigation(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.WINDOW_COVERING:
								featMapping = new FeatureMappingWindowCovering(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.HUMIDITY_CONTROL_MODE:
								featMapping = new FeatureMappingHumidityControlMode(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.HUMIDITY_CONTROL_OPERATING_STATE:
								featMapping = new FeatureMappingHumidityControlOperatingState(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.HUMIDITY_CONTROL_SETPOINT:
								featMapping = new FeatureMappingHumidityControlSetpoint(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.SENSOR_ALARM:
								featMapping = new FeatureMappingAlarmSensor(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
							case ECommandClass.BASIC:
								if (_zwaveNode.IsFortrezzWaterSensorWWA01() || _zwaveNode.IsFortrezzWaterSensorWWA02())
									featMapping = new FeatureMappingBasicFortrezzWaterSensor(_hsDeviceAndFeatures, _network, _zwaveNode, ept, cc, ccValueIds);
								break;
						}

						// A non-null mapping overwrites any earlier one for the same endpoint and
						// CC, which is what makes a second InitInternal run rebuild rather than
						// duplicate.
						if (featMapping != null)
							_features[ept.index][cc.id] = featMapping;
					}
				}

				//
				// Special mapping for Aeon Labs Minimote:
				//
				// NOTE: This device sends BASIC command for only Scene 1.
				// Therefore, we need to handle its events using BASIC
				// command since Central Scene only works for Scene 2-5. 
				//
				if (_zwaveNode.IsAeonMinimote())
				{
					// Use a fake CC to store device mapping
					Type type = typeof(CommandClass);
					// CommandClass has a non-public parameterless constructor, so reflection
					// creates the instance and then sets id, name and version through their
					// properties to form a BASIC version 1 entry.
					var fakeCC = (CommandClass)type.GetConstructor(BindingFlags.NonPublic | BindingFlags.Instance, null, [], null).Invoke(null);
					type.GetProperty("id").SetValue(fakeCC, (int)ECommandClass.BASIC);
					type.GetProperty("name").SetValue(fakeCC, "Basic");
					type.GetProperty("version").SetValue(fakeCC, 1);

					// Built on endpoint 0 with an empty value ID list and stored under the BASIC
					// id, which is where the Minimote fallback in ValueNotificationEventHandler
					// looks for it.
					var featMapping = new FeatureMappingBasicAeonMinimote(_hsDeviceAndFeatures, _network, _zwaveNode, _zwaveNode.GetEndpoint(0), fakeCC, []);
					if (featMapping != null)
						_features[0][fakeCC.id] = featMapping;
				}
			}

			// Pushes the node's current status into the Node Status feature so it is correct
			// before any lifecycle event arrives.
			UpdateNodeStatusFeature(_zwaveNode.status);

			// Value events are wired only after the mappings exist, each removed first so repeated
			// builds keep a single subscription.
			_zwaveNode.ValueUpdated -= ValueUpdatedEventHandler;
			_zwaveNode.ValueUpdated += ValueUpdatedEventHandler;
			_zwaveNode.ValueAdded -= ValueAddedEventHandler;
			_zwaveNode.ValueAdded += ValueAddedEventHandler;
			_zwaveNode.ValueNotification -= ValueNotificationEventHandler;
			_zwaveNode.ValueNotification += ValueNotificationEventHandler;
			_zwaveNode.Notification -= NotificationEventHandler;
			_zwaveNode.Notification += NotificationEventHandler;
			_zwaveNode.MetadataUpdated -= MetadataUpdatedEventHandler;
			_zwaveNode.MetadataUpdated += MetadataUpdatedEventHandler;

			// Raised last, after the mappings and the value event subscriptions are in place.
			Ready?.Invoke(this);
		}

		private void NodeReadyEventHandler(ZWaveNode node)
		{
			try
			{
				// Adopts the node instance carried by the event before rebuilding, so the mappings
				// and later commands use it.
				_zwaveNode = node;
				Logger.LogInfo($"{FullName} is ready to be used.");

				// An exception in the build is logged and swallowed; in that case Ready is not
				// raised for this notification.
				InitInternal();
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// The NodeStatus value is written as a double; CreateUpdateNodeStatusFeature registers
		/// status graphics keyed by those same values.
		/// </summary>
		private void UpdateNodeStatusFeature(NodeStatus status)
		{
			if (_hsFeatureRefNodeStatus > 0)
				_hs.UpdateFeatureValueByRef(_hsFeatureRefNodeStatus, (double)status);
		}

		private void NodeInterviewCompletedEventHandler(ZWaveNode node)
		{
			try
			{
				Logger.LogInfo($"{FullName} interview completed.");

				// Only for WAKE_UP nodes whose cached interval is exactly 0; a null result (not
				// cached) does not equal 0 and leaves the node unchanged.
				if (SupportsCC(ECommandClass.WAKE_UP))
				{
					var wakeUpIntervalValue = GetWakeUpIntervalValue();
					if (wakeUpIntervalValue == 0)
					{
						// 12 hours is 43200 seconds; the call blocks until the set command
						// completes or times out.
						SetWakeUpIntervalValue(Convert.ToInt32(TimeSpan.FromHours(12).TotalSeconds));
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}
		}

		private void NodeAwakeEventHandler(ZWaveNode node)
		{
			try
			{
				Logger.LogDebug($"{FullName} is awake.");

				// Order is status feature, then every feature mapping, then the HS generic event.
				UpdateNodeStatusFeature(NodeStatus.Awake);

				// Inform all device mappings...
				foreach (var featMappingsPerEndPoint in _features.Values)
				{
					foreach (var featMapping in featMappingsPerEndPoint.Values)
					{
						// Runs every mapping's HandleNodeAwake; an exception in one mapping skips
						// the rest and the generic event.
						featMapping?.HandleNodeAwake();
					}
				}

				_hs.RaiseGenericEventCB(GENERIC_EVENT_NODE_AWAKE, [ZWaveHomeIdAsHex, NodeId, HsDeviceRef], "ZWavePlus");
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		private void NodeAsleepEventHandler(ZWaveNode node)
		{
			try
			{
				Logger.LogDebug($"{FullName} is asleep.");

				// Unlike the awake handler, the feature mappings are not told about sleep.
				UpdateNodeStatusFeature(NodeStatus.Asleep);

				_hs.RaiseGenericEventCB(GENERIC_EVENT_NODE_ASLEEP, [ZWaveHomeIdAsHex, NodeId, HsDeviceRef], "ZWavePlus");
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		private void NodeAliveEventHandler(ZWaveNode node)
		{
			try
			{
				Logger.LogDebug($"{FullName} is alive.");

				// Alive and dead only update the status feature; no mapping or generic event is
				// involved.
				UpdateNodeStatusFeature(NodeStatus.Alive);
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		private void NodeDeadEventHandler(ZWaveNode node)
		{
			try
			{
				Logger.LogDebug($"{FullName} is dead.");

				UpdateNodeStatusFeature(NodeStatus.Dead);
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		private void NotificationEventHandler(ZWaveNode node, int ccId, JObject args)
		{
			try
			{
				// A null payload is ignored before logging.
				if (args == null) return;
				Logger.LogDebug($"{FullName}: Notification Event: {args}");

				// NOTE: Endpoint 0 is generally unused when endpoint support is needed and all relevant functions will operate on the root device
				int endpoint = 0;
				// Notifications carry no endpoint here, so they are routed only to the endpoint 0
				// mapping for the given CC.
				if (_features.ContainsKey(endpoint) && _features[endpoint].ContainsKey(ccId))
				{
					_features[endpoint][ccId].HandleNotification(args);
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		private void ValueNotificationEventHandler(ZWaveNode node, ValueNotificationArgs vn)
		{
			try
			{
				if (vn == null) return;
				Logger.LogDebug($"{FullName}: Value Notification Event: {JsonConvert.SerializeObject(vn)}");

				// NOTE: This handles Central Scene
				if (_features.ContainsKey(vn.endpoint) && _features[vn.endpoint].ContainsKey(vn.commandClass))
				{
					_features[vn.endpoint][vn.commandClass].HandleValueNotification(vn);
				}
				else if (_zwaveNode.IsAeonMinimote())
				{
					// NOTE: Aeon Labs Minimote does not use Central Scene but rather BASIC
					if (_features.ContainsKey(vn.endpoint) && _features[vn.endpoint].ContainsKey((int)ECommandClass.BASIC))
					{
						_features[vn.endpoint][(int)ECommandClass.BASIC].HandleValueNotification(vn);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		private void ValueUpdatedEventHandler(ZWaveNode node, ValueUpdatedArgs vu)
		{
			try
			{
				if (vu == null) return;
				Logger.LogDebug($"{FullName}: Value Updated Event: {JsonConvert.SerializeObject(vu)}");

				if (_features.ContainsKey(vu.endpoint) && _features[vu.endpoint].ContainsKey(vu.commandClass))
				{
					// The update is wrapped into ValueAddedOrUpdated so mappings handle added and
					// updated values through one method.
					_features[vu.endpoint][vu.commandClass].HandleValueUpdate(new ValueAddedOrUpdated(vu));
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// Public entry for a value already wrapped as ValueAddedOrUpdated, routed exactly like the
		/// node's ValueUpdated event.
		/// </summary>
		public void HandleValueUpdate(ValueAddedOrUpdated vu)
		{
			try
			{
				if (vu == null) return;
				Logger.LogDebug($"{FullName}: Value Updated Event: {JsonConvert.SerializeObject(vu)}");

				if (_features.ContainsKey(vu.endpoint) && _features[vu.endpoint].ContainsKey(vu.commandClass))
				{
					_features[vu.endpoint][vu.commandClass].HandleValueUpdate(vu);
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		private void ValueAddedEventHandler(ZWaveNode node, ValueAddedArgs va)
		{
			try
			{
				if (va == null) return;
				Logger.LogDebug($"{FullName}: Value Added Event: {JsonConvert.SerializeObject(va)}");

				if (_features.ContainsKey(va.endpoint) && _features[va.endpoint].ContainsKey(va.commandClass))
				{
					// A newly added value is passed to the same HandleValueUpdate as an update.
					_features[va.endpoint][va.commandClass].HandleValueUpdate(new ValueAddedOrUpdated(va));
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		private void MetadataUpdatedEventHandler(ZWaveNode node, MetadataUpdatedArgs mu)
		{
			try
			{
				if (mu == null) return;
				Logger.LogDebug($"{FullName}: Metadata Updated Event: {JsonConvert.SerializeObject(mu)}");

				if (_features.ContainsKey(mu.endpoint) && _features[mu.endpoint].ContainsKey(mu.commandClass))
				{
					// Metadata changes go to the owning mapping's HandleMetadataUpdate; unmatched
					// events are dropped.
					_features[mu.endpoint][mu.commandClass].HandleMetadataUpdate(mu);
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}


		public void UpdateZWaveNode(ZWaveNode node)
		{
			// A null node is ignored. Only the stored reference changes: mappings are not rebuilt
			// and the handlers attached in Init stay on the earlier instance until Init is called
			// again.
			if (node != null)
				_zwaveNode = node;
		}

		private string GetFullName()
		{
			// Location order follows the controller's Location1DisplayFirst setting; for example
			// "Kitchen", "Floor 1" and "Lamp" give "Kitchen Floor 1 Lamp" or "Floor 1 Kitchen
			// Lamp".
			if (!string.IsNullOrEmpty(HsDeviceName))
			{
				if (Controller.GetInstance().Location1DisplayFirst)
					return $"{HsDeviceLocation} {HsDeviceLocation2} {HsDeviceName}".Trim();
				else
					return $"{HsDeviceLocation2} {HsDeviceLocation} {HsDeviceName}".Trim();
			}

			return _zwaveNode.GetFullName();
		}

		private string GetShortName()
		{
			if (!string.IsNullOrEmpty(HsDeviceName))
			{
				return HsDeviceName;
			}

			return _zwaveNode.GetShortName();
		}

		public void UpdateHsDeviceAndFeatures(HsDevice hsDeviceAndFeatures, bool updateZWaveJsNameAndLocation = true)
		{
			// Replaces the cache with the device the caller passes in; name and location
			// properties read it from now on.
			_hsDeviceAndFeatures = hsDeviceAndFeatures;
			if (updateZWaveJsNameAndLocation)
			{
				// Pushes the new name and location to the node, blocking for up to two 20 second
				// commands.
				Task.Run(async () =>
				{
					return await UpdateNodeNameAndLocation();
				}).GetAwaiter().GetResult();
			}
		}

		public ECreateUpdateResult CreateUpdateHsDevice(int legacyDeviceRef, bool forceUpdate, string name = null, string location = null, string location2 = null)
		{
			// Tries three sources in turn: a legacy device to convert, the device found in the
			// constructor, and finally a new device.
			ECreateUpdateResult result = ECreateUpdateResult.Unknown;

			// Node ids are padded to three digits, so node 7 gives the suffix "-007"; ids of 1000
			// or more keep all their digits.
			string address = ZWaveHomeIdAsHex + "-" + NodeId.ToString("D3");
			PlugExtraData extraData = new();
			extraData.AddNamed("home_id", _network.ZWaveHomeIdAsHex);
			extraData.AddNamed("node_id", NodeId.ToString());
			// Records the entry assembly version on the device along with the node's listening
			// flags.
			extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());
			extraData.AddNamed("is_listening", _zwaveNode.isListening.ToString());
			extraData.AddNamed("is_frequent_listening", _zwaveNode.IsFrequentListening().ToString());

			bool updateLegacyFeatures = false;
			// The legacy ref is used only when it is positive and still exists in HS.
			if (legacyDeviceRef > 0 && _hs.DoesRefExist(legacyDeviceRef))
			{
				var deviceName = (string)_hs.GetPropertyByRef(legacyDeviceRef, EProperty.Name);
				var deviceLocation = (string)_hs.GetPropertyByRef(legacyDeviceRef, EProperty.Location);
				var deviceLocation2 = (string)_hs.GetPropertyByRef(legacyDeviceRef, EProperty.Location2);
				var relationship = (ERelationship)_hs.GetPropertyByRef(legacyDeviceRef, EProperty.Relationship);
				// A standalone legacy device is kept and turned into a feature of a new parent
				// device that copies its name and locations, with AssociatedDevices linked in both
				// directions.
				if (relationship == ERelationship.Standalone)
				{
					// Convert to new 2 new devices...
					var newDeviceData = DeviceFactory.CreateDevice("ZWavePlus")
										.WithName(deviceName)
										.WithLocation(deviceLocation)
										.WithLocation2(deviceLocation2)
										.WithAddress(address)
										.WithExtraData(extraData)
										.PrepareForHs();

					// InterfaceInfo is set on the prepared data before CreateDevice, so the new
					// device is created with the node type.
					newDeviceData.Device[EProperty.InterfaceInfo] = _zwaveNode.GetNodeType();

					_hsDeviceRef = _hs.CreateDevice(newDeviceData);

					Logger.LogInfo($"Updating Legacy Standalone Z-Wave Device {legacyDeviceRef} named '{FullName}' to new format");

					_hs.UpdatePropertyByRef(_hsDeviceRef, EProperty.AssociatedDevices, new HashSet<int> { legacyDeviceRef });

					_hs.UpdatePropertyByRef(legacyDeviceRef, EProperty.Relationship, ERelationship.Feature);
					_hs.UpdatePropertyByRef(legacyDeviceRef, EProperty.AssociatedDevices, new HashSet<int> { _hsDeviceRef });
				}
				else
				{
					// Use legacy device...
					_hsDeviceRef = legacyDeviceRef;
					Logger.LogInfo($"Updating Legacy Z-Wave Device {_hsDeviceRef} named '{FullName}' to new format");

					_hs.UpdatePropertyByRef(_hsDeviceRef, EProperty.PlugExtraData, extraData);
					_hs.UpdatePropertyByRef(_hsDeviceRef, EProperty.Interface, "ZWavePlus");
					_hs.UpdatePropertyByRef(_hsDeviceRef, EProperty.Version, 4D);
				}
				// Both conversion paths ask the feature mappings to convert legacy features as
				// well.
				updateLegacyFeatures = true;
				result = ECreateUpdateResult.ConvertedLegacy;
			}
			else if (_hsDeviceRef > 0 && _hs.DoesRefExist(_hsDeviceRef))
			{
				result = ECreateUpdateResult.Updated;

				Logger.LogInfo($"Updating Z-Wave Plus Device {_hsDeviceRef} named '{FullName}'");

				_hs.UpdatePropertyByRef(_hsDeviceRef, EProperty.PlugExtraData, extraData);

				try
				{
					// Scans the device's features and stops at the first whose HS version is below
					// 4, which switches on legacy feature conversion. Errors in the scan are
					// logged only at debug level and leave the flag as it was.
					var associatedDevices = (HashSet<int>)_hs.GetPropertyByRef(_hsDeviceRef, EProperty.AssociatedDevices);
					if (associatedDevices != null)
					{
						foreach (var assocRef in associatedDevices)
						{
							double apiVer = (double)_hs.GetPropertyByRef(assocRef, EProperty.Version);
							if (apiVer < 4D)
							{
								Logger.LogInfo($"{FullName}: Legacy feature detected ({assocRef}), an attempt to convert it to new format will happen.");
								updateLegacyFeatures = true;
								break;
							}
						}
					}
				}
				catch (Exception ex)
				{
					Logger.LogDebug(ex.ToString());
				}
			}

			// Runs when no usable device exists, including when a ref from the steps above no
			// longer exists. Empty arguments fall back to the node short name, "Z-Wave Plus" and
			// "Plugin".
			if (_hsDeviceRef == 0 || !_hs.DoesRefExist(_hsDeviceRef))
			{
				var nameToUse = String.IsNullOrEmpty(name) ? _zwaveNode.GetShortName() : name;
				var locationToUse = String.IsNullOrEmpty(location) ? "Z-Wave Plus" : location;
				var location2ToUse = String.IsNullOrEmpty(location2) ? "Plugin" : location2;

				var newDeviceData = DeviceFactory.CreateDevice("ZWavePlus")
									.WithName(nameToUse)
									.WithLocation(locationToUse)
									.WithLocation2(location2ToUse)
									.WithAddress(address)
									.WithExtraData(extraData)
									.PrepareForHs();
				newDeviceData.Device[EProperty.InterfaceInfo] = _zwaveNode.GetNodeType();

				_hsDeviceRef = _hs.CreateDevice(newDeviceData);
				Logger.LogInfo($"Created HS Device {_hsDeviceRef} for {FullName}");

				result = ECreateUpdateResult.Created;
			}

			// Reloaded before the name and location sync, which reads HsDeviceName and the
			// locations from this cache.
			_hsDeviceAndFeatures = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);

			//
			// Update name and location
			//
			Task.Run(async () =>
			{
				return await UpdateNodeNameAndLocation();
			}).GetAwaiter().GetResult();

			//
			// Now create HS features
			//
			CreateUpdateHsFeatures(updateLegacyFeatures, forceUpdate);

			//
			// Update device after features are created
			//
			_hsDeviceAndFeatures = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);

			return result;
		}

		private void CreateUpdateHsFeatures(bool updateLegacyDev, bool forceUpdate)
		{
			// Loads a fresh copy instead of using the cache; nothing is created if the device
			// cannot be loaded.
			var device = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);
			if (device == null)
			{
				Logger.LogError($"{FullName}: Cannot load device #{_hsDeviceRef}");
				return;
			}

			// The Node Status feature is created or updated first, then every feature mapping.
			CreateUpdateNodeStatusFeature(device, forceUpdate);

			foreach (var featMappingsPerEndPoint in _features.Values)
			{
				foreach (var featMapping in featMappingsPerEndPoint.Values)
				{
					featMapping?.CreateUpdateHsFeatures(device, updateLegacyDev, forceUpdate);
				}
			}
		}

		public void CreateUpdateNodeStatusFeature(HsDevice dev, bool forceUpdate)
		{
			try
			{
				// Creates the feature when the ref is unset or no longer exists in HS; its default
				// value is the node's current status.
				if (_hsFeatureRefNodeStatus <= 0 || !_hs.DoesRefExist(_hsFeatureRefNodeStatus))
				{
					string address = ZWaveHomeIdAsHex + "-" + NodeId.ToString("D3");

					PlugExtraData extraData = new();
					extraData.AddNamed("home_id", _network.ZWaveHomeIdAsHex);
					extraData.AddNamed("node_id", NodeId.ToString());
					extraData.AddNamed("property", NODE_STATUS_FEATURE_PROPERTY);

					var newFeatureData = FeatureFactory.CreateFeature("ZWavePlus", dev.Ref)
						.WithName("Node Status")
						.WithLocation(dev.Location)
						.WithLocation2(dev.Location2)
						.WithAddress(address)
						.WithExtraData(extraData)
						.WithMiscFlags(EMiscFlag.HideFromStatusPage)
						.WithDefaultValue((double)_zwaveNode.status)
						.PrepareForHs();

					_hsFeatureRefNodeStatus = _hs.CreateFeatureForDevice(newFeatureData);
					Logger.LogInfo($"Created Node Status HS Feature for {dev.Name}");
				}

				var devVer = Utils.GetDeviceVersion(_hsFeatureRefNodeStatus);
				// The status controls are rebuilt when the feature's stored version is missing or
				// older than the running assembly, or when forceUpdate is set.
				bool needToUpdateMyself = (devVer == null || devVer < Assembly.GetEntryAssembly().GetName().Version);
				if (needToUpdateMyself || forceUpdate)
				{
					// Clearing first keeps repeated rebuilds from stacking duplicate controls and
					// graphics.
					_hs.ClearStatusControlsByRef(_hsFeatureRefNodeStatus);
					_hs.ClearStatusGraphicsByRef(_hsFeatureRefNodeStatus);

					// One graphic per NodeStatus value; Dead uses the alarm image and the other
					// known states use the ok image.
					var statusGraphics = new StatusGraphic("images/HomeSeer/status/unknown.png", (double)NodeStatus.Unknown, "Unknown");
					_hs.AddStatusGraphicToFeature(_hsFeatureRefNodeStatus, statusGraphics);

					statusGraphics = new StatusGraphic("images/HomeSeer/status/ok.png", (double)NodeStatus.Asleep, "Asleep");
					_hs.AddStatusGraphicToFeature(_hsFeatureRefNodeStatus, statusGraphics);

					statusGraphics = new StatusGraphic("images/HomeSeer/status/ok.png", (double)NodeStatus.Awake, "Awake");
					_hs.AddStatusGraphicToFeature(_hsFeatureRefNodeStatus, statusGraphics);

					statusGraphics = new StatusGraphic("images/HomeSeer/status/alarm.png", (double)NodeStatus.Dead, "Dead");
					_hs.AddStatusGraphicToFeature(_hsFeatureRefNodeStatus, statusGraphics);

					statusGraphics = new StatusGraphic("images/HomeSeer/status/ok.png", (double)NodeStatus.Alive, "Alive");
					_hs.AddStatusGraphicToFeature(_hsFeatureRefNodeStatus, statusGraphics);

					int subType = 0;
					int subTypeSub = 0;
					Utils.SetDeviceType(_hsFeatureRefNodeStatus, EApiType.Sensor, subType, subTypeSub, "", "Node Status");

					Utils.RemoveMiscFlag(_hsFeatureRefNodeStatus, EMiscFlag.StatusOnly);

					// The version is stamped last, so a rebuild interrupted by an exception runs
					// again next time.
					Utils.SetDeviceVersion(_hsFeatureRefNodeStatus, Assembly.GetEntryAssembly().GetName().Version);
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		public void DeleteHsDevices()
		{
			try
			{
				// Delete HSDevice
				if (_hsDeviceRef > 0)
				{
					Logger.LogInfo($"{FullName}: Deleting HS device and features");

					// Only the device ref is deleted here; _hsDeviceRef keeps its value while the
					// cache is cleared.
					_hs.DeleteDevice(_hsDeviceRef);

					_hsDeviceAndFeatures = null;
				}

				if (_userCodeAliases != null && _userCodeAliases.Count > 0)
				{
					// Clearing and saving writes an empty setting, so the aliases do not come back
					// on the next load.
					_userCodeAliases.Clear();
					SaveUserCodeAliases();
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		public Page GetConfigPage()
		{
			// CONFIGURATION value IDs from every endpoint are passed to the page; the list is
			// empty before InitInternal succeeds.
			var configCCValueIDs = _definedValues.Where(v => v.commandClass == (int)ECommandClass.CONFIGURATION).ToList();

			return _configPage.GetPage(configCCValueIDs);
		}

		public bool OnConfigChange(Page page)
		{
			return _configPage.OnConfigChange(page);
		}

		private void LoadUserCodeAliases()
		{
			// An empty setting leaves the dictionary empty.
			string data = _network.GetIniSetting($"{NodeId}#user_code_aliases", "");
			if (!string.IsNullOrEmpty(data))
			{
				try
				{
					// JSON "null" deserializes to null, which is why the alias readers check for
					// null. Invalid JSON is logged and leaves the existing dictionary in place.
					_userCodeAliases = JsonConvert.DeserializeObject<Dictionary<int, string>>(data);
				}
				catch (Exception ex)
				{
					Logger.LogError($"{FullName}: Failed to deserialize user codes aliases, {ex.Message}");
					Logger.LogDebug(ex.ToString());
				}
			}
		}

		private void SaveUserCodeAliases()
		{
			// Saves an empty string rather than "{}" when there are no aliases, which
			// LoadUserCodeAliases treats as none.
			if (_userCodeAliases != null && _userCodeAliases.Count > 0)
			{
				string data = JsonConvert.SerializeObject(_userCodeAliases);
				_network.SaveIniSetting($"{NodeId}#user_code_aliases", data);
			}
			else
			{
				_network.SaveIniSetting($"{NodeId}#user_code_aliases", "");
			}
		}

		public string GetUserCodeAlias(int id)
		{
			// An unknown slot, or a null dictionary, gives an empty string.
			if (_userCodeAliases == null || !_userCodeAliases.ContainsKey(id))
				return "";

			return _userCodeAliases[id];
		}

		public async Task ControlDevice(List<ControlEvent> controlEvents)
		{
			try
			{
				if (controlEvents != null)
				{
					foreach (var ce in controlEvents)
					{
						// The target feature's endpoint and cc_id extra data pick the mapping.
						// Convert.ToInt32 of a null string is 0, so missing data selects endpoint
						// 0 or CC 0.
						int endpoint = Convert.ToInt32(Utils.GetExtraData(ce.TargetRef, "endpoint"));
						int ccId = Convert.ToInt32(Utils.GetExtraData(ce.TargetRef, "cc_id"));

						if (_features.ContainsKey(endpoint) && _features[endpoint].ContainsKey(ccId))
						{
							// A mapping that can express the control as a (ValueID, value) pair
							// has it written with SetValue; otherwise the mapping performs the
							// request itself.
							var ret = _features[endpoint][ccId].GetCommandValue(ce);
							if (ret != null)
							{
								await SetValue(ret.Item1, ret.Item2);
							}
							else
							{
								// Events for unknown mappings are skipped. Any exception stops the
								// remaining events in the list and is only logged.
								await _features[endpoint][ccId].HandleControlRequest(ce);
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{FullName}: {ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
		}

		public bool SupportsCC(ECommandClass commandClass)
		{
			// Answered from the node's own command class data, not from _features.
			return _zwaveNode.SupportsCC(commandClass);
		}

		public List<FeatureMappingBase> GetAllFeatureMappings()
		{
			// Flattens the mappings of all endpoints into one list in dictionary order.
			List<FeatureMappingBase> ret = [];

			foreach (var featMappingsPerEndPoint in _features.Values)
			{
				foreach (var featMapping in featMappingsPerEndPoint.Values)
				{
					ret.Add(featMapping);
				}
			}

			return ret;
		}

		public string GetFeatureName(int featRef)
		{
			// Default value
			String ret = "Unknown";
			// Reads only the cached device; a feature created after the last reload returns
			// "Unknown".
			if (_hsDeviceAndFeatures?.Features != null)
			{
				var hsFeature = _hsDeviceAndFeatures.Features.Find(f => f.Ref == featRef);
				if (hsFeature != null)
				{
					if (Controller.GetInstance().Location1DisplayFirst)
						return $"{hsFeature.Location} {hsFeature.Location2} {hsFeature.Name}".Trim();
					else
						return $"{hsFeature.Location2} {hsFeature.Location} {hsFeature.Name}".Trim();
				}
			}
			return ret;
		}

		public int? GetWakeUpIntervalValue()
		{
			var vid = new ValueID
			{
				commandClass = (int)ECommandClass.WAKE_UP,
				endpoint = 0,
				property = "wakeUpInterval",
			};

			// Reads the node's value cache only, without radio traffic; the result is null when
			// the value is not cached.
			return _zwaveNode.GetValueFromCache<int>(vid);
		}

		public bool SetWakeUpIntervalValue(int seconds)
		{
			var vid = new ValueID
			{
				commandClass = (int)ECommandClass.WAKE_UP,
				endpoint = 0,
				property = "wakeUpInterval",
			};

			// Blocks until the write completes or times out after 20 seconds.
			return Task.Run(async () =>
			{
				return await SetValue(vid, seconds);
			}).GetAwaiter().GetResult();
		}

		/// <summary>
		/// With no timeout given, TimeSpan.Zero is passed unchanged to WaitCmdAsync.
		/// </summary>
		public async Task<bool> RefreshCCValues(ECommandClass commandClass, TimeSpan timeout = default(TimeSpan))
		{
			try
			{
				Logger.LogDebug($"{FullName}: Sending Refresh CC Values command for CC {commandClass}");
				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.RefreshCCValues((int)commandClass), timeout);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed sending Refresh CC Values command for CC {commandClass}; {cmdRes.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return false;
		}

		public async Task<bool> PollDevice()
		{
			try
			{
				Logger.LogDebug($"{FullName}: Sending Refresh Values command");
				// Asks the node to refresh all of its values. Success here means the command
				// succeeded; the new values arrive later through the value events.
				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.RefreshValues(), DefaultTimeoutForNodeCmd);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed sending Refresh Values command; {cmdRes.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return false;
		}

		public async Task<bool> PollFeature(int featRef)
		{
			try
			{
				FeatureMappingBase featureMapping = null;
				// Finds a mapping whose GetFeatureRefs contains the ref; the method returns false
				// when none does.
				foreach (var featMappingsPerEndPoint in _features.Values)
				{
					foreach (var featMapping in featMappingsPerEndPoint.Values)
					{
						if (featMapping != null)
						{
							if (featMapping.GetFeatureRefs()?.Contains(featRef) ?? false)
							{
								featureMapping = featMapping;
								break;
							}
						}
						if (featureMapping != null)
							break;
					}
				}

				if (featureMapping != null)
				{
					// A mapping with a backing value ID has that value polled directly; a mapping
					// without one handles polling through its own HandlePollingRequest.
					var valueID = featureMapping.GetValueIdForPolling(featRef);
					if (valueID != null)
					{
						Logger.LogDebug($"{FullName}: Sending Poll Value command for {valueID.ToMyString()}");
						var res = await TaskUtils.WaitCmdAsync(_zwaveNode.PollValue(valueID), DefaultTimeoutForNodeCmd);
						if (!res.Success)
						{
							Logger.LogError($"{FullName}: Failed sending Poll Value command for {valueID.ToMyString()}");
							return false;
						}
						return true;
					}
					else // There is no corresponding ZWave CC value to poll. Therefore, we might need to issue custom function.
					{
						return await featureMapping.HandlePollingRequest(featRef);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
			return false;
		}

		public async Task<bool> SetValue(ValueID vid, object value)
		{
			try
			{
				Logger.LogDebug($"{FullName}: Setting value {value} for {vid.ToMyString()}");
				// Every write in this class goes through this 20 second wait; failures and
				// exceptions both end in false.
				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.SetValue(vid, value), DefaultTimeoutForNodeCmd);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed setting value {value} for {vid.ToMyString()}: {cmdRes.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return false;
		}

		public async Task<bool> SetConfigParameterValue(int parameter, int value, int valueSize)
		{
			try
			{
				Logger.LogDebug($"{FullName}: Setting config parameter value with parameter={parameter}, value={value}");

				// Configuration parameters are addressed as CONFIGURATION values on endpoint 0,
				// with the parameter number as the property.
				var vid = new ValueID
				{
					commandClass = (int)ECommandClass.CONFIGURATION,
					endpoint = 0,
					property = parameter,
				};

				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.SetValue(vid, value), DefaultTimeoutForNodeCmd);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed setting config parameter with parameter={parameter}, value={value}; {cmdRes.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return false;
		}

		public async Task<bool> SetRawConfigParameterValue(int parameter, int value, int valueSize, ConfigValueFormat valueFormat)
		{
			try
			{
				Logger.LogDebug($"{FullName}: Setting raw config parameter value with parameter={parameter}, value={value}, valueSize={valueSize}, valueFormat={valueFormat}");

				// Sends the raw value with an explicit size and format instead of going through
				// the configuration value at 1077.
				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.ZWJSS_SetRawConfigParameterValue(parameter, value, valueSize, valueFormat), DefaultTimeoutForNodeCmd);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed setting raw config parameter with parameter={parameter}, value={value}, valueSize={valueSize}; {cmdRes.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return false;
		}

		public async Task<int> GetConfigParameterValue(int parameter)
		{
			// -1 is returned when the command fails, the payload is not a JObject or it has no
			// "value" key.
			int ret = -1;

			try
			{
				var vid = new ValueID
				{
					commandClass = (int)ECommandClass.CONFIGURATION,
					endpoint = 0,
					property = parameter,
				};

				// Uses GetValue, while PollConfigParameterValue uses PollValue for the same value
				// ID.
				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.GetValue(vid), DefaultTimeoutForNodeCmd);
				if (cmdRes.Success)
				{
					var jObj = cmdRes.ResultPayload as JObject;
					if (jObj != null && jObj.ContainsKey("value"))
					{
						ret = (int)jObj["value"];
					}
				}
				else
				{
					Logger.LogError($"{FullName}: Failed invoking GetValue method for config parameter {parameter}; {cmdRes.Message}");
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return ret;
		}

		public async Task<int?> PollConfigParameterValue(int parameter)
		{
			// Null on any failure; a failed command is not logged here, only exceptions are.
			int? ret = null;

			try
			{
				var vid = new ValueID
				{
					commandClass = (int)ECommandClass.CONFIGURATION,
					endpoint = 0,
					property = parameter,
				};

				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.PollValue(vid), DefaultTimeoutForNodeCmd);
				if (cmdRes.Success)
				{
					var jObj = cmdRes.ResultPayload as JObject;
					if (jObj != null && jObj.ContainsKey("value"))
					{
						ret = (int)jObj["value"];
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return ret;
		}

		public async Task<bool> SetUserCodeRaw(int userId, string userCode)
		{
			try
			{
				Logger.LogDebug($"{FullName}: Invoking UserCodeCC.set method with userId={userId}");

				// Calls the USER_CODE CC "set" API directly with the slot, Enabled status and
				// code, bypassing the value at 1223.
				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.InvokeCCAPI((int)ECommandClass.USER_CODE, "set", userId, (int)LockUserCode.EUserCodeStatus.Enabled, userCode), DefaultTimeoutForNodeCmd);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed invoking UserCodeCC.set method with userId={userId}; {cmdRes.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return false;
		}

		public async Task<bool> SetUserCode(int userId, string userCode, string alias = null)
		{
			bool ok = false;

			try
			{
				Logger.LogDebug($"{FullName}: Setting userCode {userId} property");

				// The userCode value is keyed by slot number through propertyKey.
				var vid = new ValueID
				{
					commandClass = (int)ECommandClass.USER_CODE,
					endpoint = 0,
					property = "userCode",
					propertyKey = userId
				};

				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.SetValue(vid, userCode), DefaultTimeoutForNodeCmd);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed to set userCode {userId} property; {cmdRes.Message}");
				}
				else
				{
					ok = true;
				}

				// Alias handling does not depend on whether the code write succeeded. A null alias
				// leaves it untouched, an empty alias removes it, and a new non-empty alias is
				// stored; the setting is saved only when something changes.
				if (alias != null)
				{
					if (!string.IsNullOrEmpty(alias))
					{
						if (!_userCodeAliases.ContainsKey(userId) || _userCodeAliases[userId] != alias)
						{
							_userCodeAliases[userId] = alias;
							SaveUserCodeAliases();
						}
					}
					else
					{
						if (_userCodeAliases.ContainsKey(userId))
						{
							_userCodeAliases.Remove(userId);
							SaveUserCodeAliases();
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return ok;
		}

		public async Task<bool> ClearUserCodeRaw(int userId)
		{
			try
			{
				Logger.LogDebug($"{FullName}: Invoking UserCodeCC.clear method with userId={userId}");

				// Calls the USER_CODE CC "clear" API directly for the slot.
				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.InvokeCCAPI((int)ECommandClass.USER_CODE, "clear", userId), DefaultTimeoutForNodeCmd);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed invoking UserCodeCC.clear method with userId={userId}; {cmdRes.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return false;
		}

		public async Task<bool> ClearUserCode(int userId)
		{
			bool ok = false;
			try
			{
				Logger.LogDebug($"{FullName}: Setting userIdStatus {userId} property to 0");

				var vid = new ValueID
				{
					commandClass = (int)ECommandClass.USER_CODE,
					endpoint = 0,
					property = "userIdStatus",
					propertyKey = userId
				};

				// Clears a slot by setting its userIdStatus to Available rather than erasing the
				// code.
				ZWaveJsCmdResult cmdRes = await TaskUtils.WaitCmdAsync(_zwaveNode.SetValue(vid, (int)LockUserCode.EUserCodeStatus.Available), DefaultTimeoutForNodeCmd);
				if (!cmdRes.Success)
				{
					Logger.LogError($"{FullName}: Failed to set userIdStatus {userId} property to 0; {cmdRes.Message}");
				}
				else
				{
					ok = true;
				}

				// The alias is removed even if the status write failed.
				if (_userCodeAliases.ContainsKey(userId))
				{
					_userCodeAliases.Remove(userId);
					SaveUserCodeAliases();
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return ok;
		}

		public int GetUserCodeNumber()
		{
			// Counts userCode value IDs on endpoint 0; this is 0 before defined values are loaded.
			return _definedValues?.Where(v => (v.commandClass == (int)ECommandClass.USER_CODE) && (v.endpoint == 0) && (Convert.ToString(v.property) == "userCode")).Count() ?? 0;
		}

		public async Task<Dictionary<int, LockUserCode>> GetAllUserCodes()
		{
			Dictionary<int, LockUserCode> userCodes = [];

			try
			{
				if (_definedValues != null)
				{
					// Query status
					foreach (var vid in _definedValues.Where(v => (v.commandClass == (int)ECommandClass.USER_CODE) && (v.endpoint == 0) && (Convert.ToString(v.property) == "userIdStatus")))
					{
						int userId = Convert.ToInt32(vid.propertyKey);
						LockUserCode.EUserCodeStatus status = LockUserCode.EUserCodeStatus.Unknown;

						// Reads are sequential, each up to 2 seconds, so 30 slots can take up to
						// 120 seconds across both passes.
						var ccValueRes = await TaskUtils.WaitCmdAsync(_zwaveNode.GetValue(vid), TimeSpan.FromSeconds(2));
						if (ccValueRes.Success)
						{
							var jObj = ccValueRes.ResultPayload as JObject;
							if (jObj != null && jObj.ContainsKey("value"))
							{
								status = (LockUserCode.EUserCodeStatus)(int)jObj["value"];
							}
						}
						userCodes[userId] = new LockUserCode(userId) { Status = status };
						if (_userCodeAliases.ContainsKey(userId))
						{
							userCodes[userId].Alias = _userCodeAliases[userId];
						}
					}

					// Query code
					foreach (var vid in _definedValues.Where(v => (v.commandClass == (int)ECommandClass.USER_CODE) && (v.endpoint == 0) && (Convert.ToString(v.property) == "userCode")))
					{
						int userId = Convert.ToInt32(vid.propertyKey);
						string code = "";

						// Pass two skips the code read for slots already known to be Available, so
						// their code stays "". Every other slot, including those with Unknown
						// status, is read.
						if (!userCodes.ContainsKey(userId) || userCodes[userId].Status != LockUserCode.EUserCodeStatus.Available)
						{
							var ccValueRes = await TaskUtils.WaitCmdAsync(_zwaveNode.GetValue(vid), TimeSpan.FromSeconds(2));
							if (ccValueRes.Success)
							{
								var jObj = ccValueRes.ResultPayload as JObject;
								if (jObj != null && jObj.ContainsKey("value"))
								{
									code = (string)jObj["value"];
								}
							}
						}

						// A slot that has a code value but no status value still gets an entry,
						// with its alias, and keeps LockUserCode's default status.
						if (userCodes.ContainsKey(userId))
						{
							userCodes[userId].Code = code;
						}
						else
						{
							userCodes[userId] = new LockUserCode(userId) { Code = code };
							if (_userCodeAliases.ContainsKey(userId))
							{
								userCodes[userId].Alias = _userCodeAliases[userId];
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return userCodes;
		}

		public async Task<bool> UpdateNodeNameAndLocation()
		{
			try
			{
				// Empty cached names and locations are sent as empty strings.
				string name = HsDeviceName;
				string location;
				// Location joins both HS locations in the same order FullName uses.
				if (Controller.GetInstance().Location1DisplayFirst)
					location = $"{HsDeviceLocation} {HsDeviceLocation2}".Trim();
				else
					location = $"{HsDeviceLocation2} {HsDeviceLocation}".Trim();

				Logger.LogDebug($"{FullName} Setting node name to {name} ");
				ZWaveJsCmdResult nameRes = await TaskUtils.WaitCmdAsync(_zwaveNode.SetName(name, false), DefaultTimeoutForNodeCmd);
				// The name is set first; a name failure returns false before the location is
				// attempted.
				if (!nameRes.Success)
				{
					Logger.LogError($"{FullName}: Failed setting node name to {name}; {nameRes.Message}");
					return false;
				}

				Logger.LogDebug($"{FullName} Setting node location to {location} ");
				nameRes = await TaskUtils.WaitCmdAsync(_zwaveNode.SetLocation(location, false), DefaultTimeoutForNodeCmd);
				if (!nameRes.Success)
				{
					Logger.LogError($"{FullName}: Failed setting node location to {location}; {nameRes.Message}");
					return false;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
				return false;
			}
			return true;
		}

		public async Task<bool> Ping()
		{
			try
			{
				Logger.LogDebug($"{FullName}: Sending Ping command");
				var res = await TaskUtils.WaitCmdAsync(_zwaveNode.Ping(), DefaultTimeoutForNodeCmd);
				if (!res.Success)
				{
					Logger.LogError($"{FullName}: Failed sending Ping command; {res.Message}");
					return false;
				}
				// Success only means the command ran; the boolean payload carries the node's ping
				// answer.
				return (bool)res.ResultPayload;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
			return false;
		}

		public async Task<bool> Reinterview()
		{
			try
			{
				Logger.LogDebug($"{FullName}: Sending Refresh Info command");
				// Refreshing info starts a full re-interview, hence the 10 minute limit.
				var res = await TaskUtils.WaitCmdAsync(_zwaveNode.RefreshInfo(), TimeSpan.FromMinutes(10));
				if (!res.Success)
				{
					Logger.LogError($"{FullName}: Failed refreshing info; {res.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
			return false;
		}

		public async Task<bool> RemoveFailedNode()
		{
			try
			{
				Logger.LogDebug($"{FullName}: Sending Remove Failed Node command");
				// Goes through the network's controller, not the node, and uses the 10 minute
				// limit.
				var res = await TaskUtils.WaitCmdAsync(_network.ZWaveJsClient.Controller.RemoveFailedNode(NodeId), TimeSpan.FromMinutes(10));
				if (!res.Success)
				{
					Logger.LogError($"{FullName}: Failed Removing Failed Node; {res.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
			return false;
		}

		public async Task<bool> RebuilNodeRoutes()
		{
			try
			{
				Logger.LogDebug($"{FullName}: Sending Rebuild Node Routes command");
				var res = await TaskUtils.WaitCmdAsync(_network.ZWaveJsClient.Controller.RebuildNodeRoutes(NodeId), DefaultTimeoutForNodeCmd);
				if (!res.Success)
				{
					Logger.LogError($"{FullName}: Failed rebuilding node routes; {res.Message}");
					return false;
				}
				// Returns the controller's boolean payload, not just command success.
				return (bool)res.ResultPayload;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
			return false;
		}

		public async Task<bool> AbortFirmwareUpdate()
		{
			try
			{
				Logger.LogDebug($"{FullName}: Sending Abort Firmware Update command");
				var res = await TaskUtils.WaitCmdAsync(_zwaveNode.AbortFirmwareUpdate(), TimeSpan.FromMinutes(1));
				if (!res.Success)
				{
					Logger.LogError($"{FullName}: Failed to abort firmware update; {res.Message}");
					return false;
				}
				return true;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
			return false;
		}

		public async Task<ZWaveJsCmdResult> UpdateFirmware(string firmwareFile, ZWaveNode.FirmwareUpdateProgressEvent updateProgress)
		{
			ZWaveJsCmdResult res = null;
			try
			{
				// The caller's progress handler is attached only for this call; the finally block
				// detaches it whether the update succeeds, fails or throws.
				_zwaveNode.FirmwareUpdateProgress += updateProgress;

				Logger.LogDebug($"{FullName}: Sending Update Firmware command");
				// Sends a single firmware file with a 60 minute limit; a failed result is logged
				// and returned to the caller.
				res = await TaskUtils.WaitCmdAsync(_zwaveNode.UpdateFirmware([FirmwareUpdate.Create(firmwareFile)]), TimeSpan.FromMinutes(60));
				if (!res.Success)
				{
					Logger.LogError($"{FullName}: Failed to update firmware; {res.Message}");
				}
				return res;
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
				// Exceptions become a failed result carrying the exception message, so callers
				// always get a result object.
				res = new ZWaveJsCmdResult("", ex.Message, false);
			}
			finally
			{
				_zwaveNode.FirmwareUpdateProgress -= updateProgress;
			}

			return res;
		}

		public async Task<List<ZWaveAssociation>> GetAllAssociations(int endpoint)
		{
			List<ZWaveAssociation> associations = [];

			try
			{
				AssociationAddress source = new()
				{
					nodeId = NodeId,
					endpoint = endpoint
				};

				// Groups are fetched first so each association can be paired with its group
				// description.
				var resultAssocGroups = await TaskUtils.WaitCmdAsync(_network.ZWaveJsClient.Controller.GetAssociationGroups(NodeId, endpoint), TimeSpan.FromSeconds(2));
				if (resultAssocGroups.Success)
				{
					Dictionary<int, AssociationGroup> assocGroups = resultAssocGroups.ResultPayload as Dictionary<int, AssociationGroup>;
					if (assocGroups == null) return associations;

					// A failed association query is logged and gives an empty list even though the
					// groups were read.
					var resultAssocs = await TaskUtils.WaitCmdAsync(_network.ZWaveJsClient.Controller.GetAssociations(NodeId, endpoint), TimeSpan.FromSeconds(2));
					// Some device may not support query of associations, in that case resultAssocs will have error and will be ignored
					if (resultAssocs.Success)
					{
						Dictionary<int, AssociationAddress[]> assocs = resultAssocs.ResultPayload as Dictionary<int, AssociationAddress[]>;
						if (assocs == null) return associations;
						foreach (var assoc in assocs)
						{
							// A group key missing from the group list is passed as a null
							// AssociationGroup.
							assocGroups.TryGetValue(assoc.Key, out AssociationGroup assocGroup);
							associations.Add(new ZWaveAssociation(source, assoc.Key, assocGroup, assoc.Value));
						}
					}
					else
					{
						Logger.LogError($"{FullName}: Failed to get associations for endpoint {endpoint}: {resultAssocs.FormatErrorMsg()}");
					}
				}
				else
				{
					Logger.LogError($"{FullName}: Failed to get association groups for endpoint {endpoint}: {resultAssocGroups.FormatErrorMsg()}");
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}
			return associations;
		}

		public async Task<Dictionary<int, AssociationGroup>> GetAssociationGroups(int endpoint)
		{
			Dictionary<int, AssociationGroup> ret = [];
			try
			{
				var resultAssocGroups = await TaskUtils.WaitCmdAsync(_network.ZWaveJsClient.Controller.GetAssociationGroups(NodeId, endpoint), TimeSpan.FromSeconds(2));
				if (resultAssocGroups.Success)
				{
					// An empty dictionary is returned on failure or exception.
					ret = (Dictionary<int, AssociationGroup>)resultAssocGroups.ResultPayload;
				}
				else
				{
					Logger.LogError($"{FullName}: Failed to get association groups for endpoint {endpoint}: {resultAssocGroups.FormatErrorMsg()}");
				}
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());
			}

			return ret;
		}

		public async Task<ZWaveJsCmdResult> AddAssociations(int? endpoint, int group, AssociationAddress[] targets)
		{
			ZWaveJsCmdResult res;
			try
			{
				AssociationAddress source = new()
				{
					nodeId = NodeId,
					endpoint = endpoint
				};

				// The nullable endpoint is passed through unchanged as the source endpoint.
				// Exceptions become a failed result, so callers always receive a ZWaveJsCmdResult.
				res = await TaskUtils.WaitCmdAsync(_network.ZWaveJsClient.Controller.AddAssociations(source, group, targets), DefaultTimeoutForNodeCmd);
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());

				res = new ZWaveJsCmdResult("", ex.Message, false);
			}
			return res;
		}

		public async Task<ZWaveJsCmdResult> RemoveAssociations(int? endpoint, int group, AssociationAddress[] targets)
		{
			ZWaveJsCmdResult res;
			try
			{
				AssociationAddress source = new()
				{
					nodeId = NodeId,
					endpoint = endpoint
				};

				// Mirrors AddAssociations with the same source construction, timeout and exception
				// handling.
				res = await TaskUtils.WaitCmdAsync(_network.ZWaveJsClient.Controller.RemoveAssociations(source, group, targets), DefaultTimeoutForNodeCmd);
			}
			catch (Exception ex)
			{
				Logger.LogError($"{ex.Message}");
				Logger.LogDebug(ex.ToString());

				res = new ZWaveJsCmdResult("", ex.Message, false);
			}
			return res;
		}
	}
}
