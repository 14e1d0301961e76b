/*
 * Manages one Z-Wave network. Its settings live in a per-network INI section, and it can launch a
 * local Z-Wave JS UI process. It connects a Z-Wave JS driver client over a websocket and keeps one
 * DeviceMapping per network node, keyed by node id and guarded by _deviceMappingsLock. In embedded
 * mode Init must run before Start, because only Init creates the ZWaveJsUi that Start launches.
 * Start creates the client through InitClient and can block on a reset event until the
 * driver-ready handler has mapped the existing nodes and set ZWaveJsClientInitialized; node add
 * and remove events then keep the mappings in step. Config pages, control events, polls and event
 * actions reach a mapping through the home id and node id stored in each HS device's extra data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Logging;
using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.Events;
using ZWaveJS.NET;
using ZWaveJS.NET.Enums;
using HSPI_ZWavePlus.Util;

namespace HSPI_ZWavePlus
{
    /// <summary>
    /// One instance per network; all instances share the static plugin controller and HS interface.
    /// </summary>
    internal class NetworkController
    {
        #region Constructors

        private NetworkController(String id)
        {
            this.Id = id;
            // Every INI read and write, and ClearIniSection in Delete, goes through this
            // id-specific section, so two networks never share keys.
            _iniSection = $"NETWORK_CONTROLLER_{Id}";
            _disabled = Convert.ToBoolean(GetIniSetting("disabled", false.ToString()));
            _useExternalZWaveJs = Convert.ToBoolean(GetIniSetting("external", false.ToString()));
            _zWaveJsIpAddress = GetIniSetting("ip_address", "127.0.0.1");
            _zWaveJsWsPort = Convert.ToInt32(GetIniSetting("ws_port", 3000.ToString()));
            _zWaveJsUiPort = Convert.ToInt32(GetIniSetting("ui_port", 8091.ToString()));
            _showZWaveJsFrontEnd = Convert.ToBoolean(GetIniSetting("show_front_end", false.ToString()));
        }

        public static NetworkController CreateNew(string friendlyName)
        {
            // Assigning FriendlyName through the property persists it, since _friendlyName starts
            // null and so differs from any non-null name.
            var controller = new NetworkController(Guid.NewGuid().ToString()) { FriendlyName = friendlyName };
            return controller;
        }

        public static NetworkController CreateFromId(string id)
        {
            var controller = new NetworkController(id);
            // Sets the field rather than the property, so loading an existing network does not
            // write the name back; a missing name reads as "Z-Wave Network".
            controller._friendlyName = controller.GetIniSetting("friendly_name", "Z-Wave Network");
            return controller;
        }

        #endregion

        #region Constants & Delegates

        /// <summary>
        /// Milliseconds (90 s) allowed for the embedded server to come up and the client to
        /// connect. Status reporting and startup-error handling also use it to decide when a failed
        /// connection counts as an error.
        /// </summary>
        private const int ALLOWED_TIME_FOR_ZWAVE_JS_CLIENT_CONNECTION = 90000;
        
        public delegate void DeviceMappingAddedEvent(DeviceMapping deviceMapping);

        public delegate void LogEvent(string message, ELogType level);

        #endregion

        #region Member Variables

        /// <summary>
        /// Static, so it is resolved once for the type and shared by every network controller.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();
        private static IHsController _hs = _controller.HS;

        private string _iniSection;

        /// <summary>
        /// Keyed by Z-Wave node id; the controller node itself never gets an entry.
        /// </summary>
        private Dictionary<int, DeviceMapping> _deviceMappings = new Dictionary<int, DeviceMapping>();
        private readonly object _deviceMappingsLock = new object();

        /// <summary>
        /// Non-null only while Start runs; the driver-ready handler signals it so a waiting Start
        /// can return.
        /// </summary>
        private ManualResetEvent _zwaveJsClientInitEvent;

        /// <summary>
        /// DateTime.MinValue until InitClient first runs; GetPluginstatus relies on that to skip
        /// its timeout check.
        /// </summary>
        private DateTime _lastZWaveJsClientStart;

        private bool _useExternalZWaveJs;
        private bool _showZWaveJsFrontEnd;

        private string _zWaveJsIpAddress;
        private int _zWaveJsWsPort;
        private int _zWaveJsUiPort;
        private string _friendlyName;
        private bool _disabled;

        /// <summary>
        /// QueueEventAction feeds this runner and Shut stops it.
        /// </summary>
        private EventActionRunner _eventActionRunner = new EventActionRunner();

        #endregion

        #region Properties

        public string Id { get; private set; }
        public ZWaveJS.NET.Driver ZWaveJsClient { get; protected set; }

        public bool ZWaveJsClientInitialized { get; protected set; }
        public ZWaveJsUi ZWaveJsUi { get; protected set; }

        /// <summary>
        /// Returns the live dictionary without taking the lock, unlike DeviceMappingsList, which
        /// copies the values under the lock.
        /// </summary>
        public Dictionary<int, DeviceMapping> DeviceMappings => _deviceMappings;

        /// <summary>
        /// Copy taken under the lock, so callers can iterate it while nodes are added or removed.
        /// </summary>
        public List<DeviceMapping> DeviceMappingsList
        {
            get
            {
                lock (_deviceMappingsLock)
                {
                    return _deviceMappings.Values.ToList();
                }
            }
        }

        /// <summary>
        /// Formats the controller home id as eight upper-case hex digits, e.g. 6699 becomes
        /// "00001A2B". Returns null when there is no client or controller, or when the id is 0.
        /// </summary>
        public string ZWaveHomeIdAsHex
        {
            get
            {
                var homeId = ZWaveJsClient?.Controller?.homeId ?? 0;
                if (0 != homeId)
                {
                    return homeId.ToString("X8");
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// This setter, and the other bool and string setters below, write to the INI file only
        /// when the value changes; the two port setters write on every assignment.
        /// </summary>
        public bool ZWaveJsExternal
        {
            get => _useExternalZWaveJs;
            set
            {
                if (value != _useExternalZWaveJs)
                {
                    _useExternalZWaveJs = value;
                    SaveIniSetting("external", _useExternalZWaveJs.ToString());
                }
            }
        }

        public bool ShowZWaveJsFrontEnd
        {
            get => _showZWaveJsFrontEnd;
            set
            {
                if (value != _showZWaveJsFrontEnd)
                {
                    _showZWaveJsFrontEnd = value;
                    SaveIniSetting("show_front_end", _showZWaveJsFrontEnd.ToString());
                }
            }
        }

        public string ZWaveJsIpAddress
        {
            get => _zWaveJsIpAddress;
            set
            {
                if (value != _zWaveJsIpAddress)
                {
                    _zWaveJsIpAddress = value;
                    SaveIniSetting("ip_address", _zWaveJsIpAddress);
                }
            }
        }

        public string FriendlyName
        {
            get => _friendlyName;
            set
            {
                if (value != _friendlyName)
                {
                    _friendlyName = value;
                    SaveIniSetting("friendly_name", _friendlyName);
                }
            }
        }

        /// <summary>
        /// The new port is used when InitClient next builds a connection string and when Init next
        /// constructs ZWaveJsUi.
        /// </summary>
        public int ZWaveJsWsPort
        {
            get => _zWaveJsWsPort;

            set
            {
                _zWaveJsWsPort = value;
                SaveIniSetting("ws_port", _zWaveJsWsPort.ToString());
            }
        }

        public int ZWaveJsUiPort
        {
            get => _zWaveJsUiPort;

            set
            {
                _zWaveJsUiPort = value;
                SaveIniSetting("ui_port", _zWaveJsUiPort.ToString());
            }
        }

        /// <summary>
        /// Read by Start, GetPluginstatus and QueueEventAction; setting it does not stop a running
        /// network by itself.
        /// </summary>
        public bool Disabled
        {
            get => _disabled;
            set
            {
                if (value != _disabled)
                {
                    _disabled = value;
                    SaveIniSetting("disabled", _disabled.ToString());
                }
            }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Returns false at once when disabled. With restart, it first tears down the client, the
        /// UI and the mappings. In embedded mode it launches the UI process, pauses 3 s, then waits
        /// up to 90 s; with an external server it waits 20 s. With waitForClientInit false, success
        /// only means the client was created and started, not that it connected.
        /// </summary>
        public bool Start(bool waitForClientInit, bool restart)
        {
            var result = false;

            try
            {
                if (_disabled)
                {
                    return result;
                }

                // Wait used for an external server; replaced below in embedded mode.
                var timeout = 20000;

                if (restart)
                {
                    // Stop also clears the mappings, so a restart rebuilds them once the driver is
                    // ready again.
                    Stop();
                }

                // Created before InitClient, so a driver-ready event that arrives quickly still
                // finds it to signal.
                _zwaveJsClientInitEvent = new ManualResetEvent(false);

                if (!_useExternalZWaveJs)
                {
                    timeout = ALLOWED_TIME_FOR_ZWAVE_JS_CLIENT_CONNECTION;
                    if (restart)
                    {
                        LogInfo("Attempting to restart Z-Wave JS server.");
                    }

                    // ZWaveJsUi is only assigned by Init, so Init must have run for this network
                    // first.
                    ZWaveJsUi.Start();

                    // Fixed pause so the freshly launched server can start listening before the
                    // client connects.
                    Thread.Sleep(3000);
                }

                if (InitClient())
                {
                    if (waitForClientInit)
                    {
                        // WaitOne turns true once the driver-ready handler calls Set; the flag is
                        // checked as well, so success needs a fully initialized client.
                        if (_zwaveJsClientInitEvent.WaitOne(timeout))
                        {
                            if (ZWaveJsClientInitialized)
                            {
                                result = true;
                            }
                        }
                        else
                        {
                            // E.g. with the embedded timeout of 90000 ms this reports 90s.
                            LogError($"ZWave JS client could not connect after waiting {timeout / 1000}s");
                        }
                    }
                    else
                    {
                        result = true;
                    }
                }
                else
                {
                    LogError($"ZWave JS client failed to initialize.");
                }

                // Cleared so driver-ready events after Start returns skip the signal.
                _zwaveJsClientInitEvent = null;
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }

            return result;
        }

        /// <summary>
        /// Order is client, then UI process, then the mapping dictionary; the HS devices behind the
        /// mappings stay in place. Errors are logged, not rethrown.
        /// </summary>
        public void Stop()
        {
            try
            {
                ShutClient();
                ZWaveJsUi?.Stop();
                lock (_deviceMappingsLock)
                {
                    _deviceMappings.Clear();
                }
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Only embedded mode has work to do here. The first time, when no port is stored, it picks
        /// free UI and websocket ports that avoid ports held by other networks. It then creates the
        /// ZWaveJsUi wrapper and checks its installation. Returns false only when an exception is
        /// thrown.
        /// </summary>
        public bool Init()
        {
            bool result = false;

            try
            {
                if (!_useExternalZWaveJs)
                {
                    // An empty stored value means no port was ever assigned; the constructor's
                    // 8091 default is not persisted, so this still runs on first start.
                    if (String.IsNullOrEmpty(GetIniSetting("ui_port", "")))
                    {
                        // Init ui port
                        var port = Utils.GetFirstFreePort(8091, 8121,
                            GetAlreadyUsedUiPorts());
                        // A result of 0 is treated as no free port in the range; the default is
                        // then used anyway.
                        if (0 == port)
                        {
                            LogWarning(
                                "Cannot find a free port between 8091 and 8121 for ZWave JS UI. You will need to set the port from the Settings page.");
                            port = 8091;
                        }

                        // Assigning through the property persists the port, so later Init calls
                        // keep it.
                        ZWaveJsUiPort = port;
                    }

                    if (String.IsNullOrEmpty(GetIniSetting("ws_port", "")))
                    {
                        // Init ws port
                        var port = Utils.GetFirstFreePort(3000, 3020,
                            GetAlreadyUsedWsPorts());
                        if (0 == port)
                        {
                            LogWarning(
                                "Cannot find a free port between 3000 and 3020 for the ZWave JS Websocket server. ");
                            port = 3000;
                        }

                        ZWaveJsWsPort = port;
                    }

                    // Built with the ports chosen above; a port changed later only reaches a
                    // ZWaveJsUi constructed afterwards.
                    ZWaveJsUi = new ZWaveJsUi(this, ZWaveJsUiPort, ZWaveJsWsPort);
                    ZWaveJsUi.CheckInstallation();
                }

                result = true;
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }

            return result;
        }



        /// <summary>
        /// Final shutdown: stops queued event actions, then the network, then drops the UI wrapper
        /// so a later Start cannot reuse it.
        /// </summary>
        public void Shut()
        {
            try
            {
                _eventActionRunner.Stop();
                Stop();
                ZWaveJsUi = null;
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Removes the network permanently: stops it, deletes the embedded UI store, deletes every
        /// mapped HS device and clears this network's INI section.
        /// </summary>
        public void Delete()
        {
            try
            {
                // Taken before Stop, because Stop clears the dictionary and the loop below would
                // otherwise find nothing to delete.
                var mappings = DeviceMappingsList;
                Stop();

                // Delete ZWaveJSUI store
                if (ZWaveJsUi != null)
                {
                    ZWaveJsUi.DeleteStore();
                    ZWaveJsUi = null;
                }

                // Deleting the HS devices will remove them from the device mappings
                foreach (var mapping in mappings)
                {
                    mapping.DeleteHsDevices();
                }

                // Removes every stored setting of this network, so loading the same id afterwards
                // yields defaults.
                _hs.ClearIniSection(_iniSection, _controller.IniFile);
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Checks run in priority order. A disabled network reports OK. In embedded mode the
        /// install, start and run state come next, followed by the client connection state. Last
        /// comes whether any mapping owns an HS device.
        /// </summary>
        public PluginStatus GetPluginstatus()
        {
            if (_disabled)
            {
                return PluginStatus.Ok();
            }

            if (!_useExternalZWaveJs)
            {
                // While installing, each listed step has its own message; any other step falls
                // through to the client checks below.
                if (ZWaveJsUi?.IsInstalling ?? false)
                {
                    // Show install status
                    switch (ZWaveJsUi.InstallationStep)
                    {
                        case HSPI_ZWavePlus.ZWaveJsUi.EInstallationStep.ZWaveJsUiCheck:
                            return PluginStatus.Info("Checking Z-Wave JS UI install...");
                        case HSPI_ZWavePlus.ZWaveJsUi.EInstallationStep.ZWaveJsUiInstall:
                            return PluginStatus.Info("Installing Z-Wave JS UI...");
                        case HSPI_ZWavePlus.ZWaveJsUi.EInstallationStep.ZWaveJsUiConfig:
                            return PluginStatus.Info($"Configuring Z-Wave JS UI for {FriendlyName}...");
                    }
                }
                else if (ZWaveJsUi?.IsStarting ?? false)
                {
                    // Show starting status
                    return PluginStatus.Info($"Starting Z-Wave JS UI for {FriendlyName}...");
                }
                else if (!(ZWaveJsUi?.IsRunning ?? false))
                {
                    return PluginStatus.Critical(
                        $"Z-Wave JS UI for {FriendlyName} is NOT running. Check the logs for more information.");
                }
            }

            if (!ZWaveJsClientInitialized)
            {
                // In embedded mode, missing interface settings explain the missing connection, so
                // this guidance is shown before any timeout error.
                if (!_useExternalZWaveJs && !ZWaveJsUi.IsInterfaceSettingsSet())
                {
                    return PluginStatus.Info(
                        "Go to the <a href='/ZWavePlus/settings.html'>Settings page</a> to set your interface settings.");
                }
                else if (_lastZWaveJsClientStart != DateTime.MinValue &&
                         (DateTime.Now - _lastZWaveJsClientStart).TotalMilliseconds > ALLOWED_TIME_FOR_ZWAVE_JS_CLIENT_CONNECTION)
                {
                    // Reached only after a client was started at least once and more than 90 s
                    // have passed, e.g. 120 s after InitClient; within the window the network
                    // reports that it is still initializing.
                    return PluginStatus.Critical(
                        $"Plugin is not connected to ZWave JS Server for {FriendlyName}. Check the logs for more information.");
                }

                return PluginStatus.Info($"Initializing Z-Wave JS Client/Server for {FriendlyName}");
            }

            var hasDevices = false;
            foreach (var deviceMapping in DeviceMappingsList)
            {
                // A positive ref means the mapping has created its HS device; one such mapping is
                // enough.
                if (deviceMapping.HsDeviceRef > 0)
                {
                    hasDevices = true;
                    break;
                }
            }

            if (!hasDevices)
            {
                return PluginStatus.Info(
                    $"No devices managed for {FriendlyName}. Learn more <a href='https://docs.example/products/z-wave-plus' target='_blank' rel='noopener noreferrer'>here</a>.");
            }

            return PluginStatus.Ok();
        }
        #endregion
        #region Client/Driver related methods

        public bool InitClient()
        {
            var result = false;
            try
            {
                var connectionString = $"ws://{_zWaveJsIpAddress}:{_zWaveJsWsPort}";
                LogInfo($"Starting ZWave JS client ({connectionString}).");
                // Recorded before connecting, so the startup-error handler and the status check
                // measure the 90 s window from this moment.
                _lastZWaveJsClientStart = DateTime.Now;
                ZWaveJsClient = new ZWaveJS.NET.Driver(new Uri(connectionString), 42, 10000);
                ZWaveJsClient.DriverReady += DriverReadyEventHandler;
                ZWaveJsClient.StartUpError += StartupErrorEventHandler;
                ZWaveJsClient.ConnectionLost += ConnectionLostEventHandler;
                ZWaveJsClient.UnexpectedHostExit += UnexpectedHostExitEventHandler;
                ZWaveJsClient.Start();
                result = true;
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }

            return result;
        }

        /// <summary>
        /// Unhooks the four handlers InitClient added, so the destroyed driver no longer calls back
        /// into this controller, then destroys it. The initialized flag is cleared even when there
        /// is no client.
        /// </summary>
        public bool ShutClient()
        {
            var result = false;

            try
            {
                if (ZWaveJsClient != null)
                {
                    LogInfo("Stopping ZWave JS client.");
                    ZWaveJsClient.DriverReady -= DriverReadyEventHandler;
                    ZWaveJsClient.StartUpError -= StartupErrorEventHandler;
                    ZWaveJsClient.ConnectionLost -= ConnectionLostEventHandler;
                    ZWaveJsClient.UnexpectedHostExit -= UnexpectedHostExitEventHandler;

                    ZWaveJsClient.Destroy();
                }

                ZWaveJsClientInitialized = false;
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }

            return result;
        }

        /// <summary>
        /// Picks a log level for a failed connection. An external server always logs an error. In
        /// embedded mode without interface settings, failure is expected, so it logs at debug
        /// level. Otherwise the retry message is traced within 90 s of InitClient (e.g. at 30 s)
        /// and logged as an error after that (e.g. at 120 s); any other message is always an error.
        /// </summary>
        private void StartupErrorEventHandler(string message)
        {
            try
            {
                if (_useExternalZWaveJs)
                {
                    LogError($"Failed to connect to Z-Wave JS server: {message}");
                }
                else
                {
                    if (!ZWaveJsUi.IsInterfaceSettingsSet())
                    {
                        LogDebug("Z-Wave Interface Settings are not set.");
                        LogDebug($"Failed to connect to Z-Wave JS server: {message}");
                    }
                    else
                    {
                        if (message.Contains("Could not connect to the server, Connection will continue to try") &&
                            (DateTime.Now - _lastZWaveJsClientStart).TotalMilliseconds <
                            ALLOWED_TIME_FOR_ZWAVE_JS_CLIENT_CONNECTION)
                        {
                            LogTrace($"Failed to connect to Z-Wave JS server: {message}");
                        }
                        else
                        {
                            LogError($"Failed to connect to Z-Wave JS server: {message}");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Only logs; the client, the initialized flag and the mappings are left unchanged.
        /// </summary>
        private void ConnectionLostEventHandler(string message)
        {
            try
            {
                LogError($"Connection to Z-Wave JS server was lost: {message}");
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Logs a warning and returns true to the driver, or false if logging itself throws.
        /// </summary>
        private bool UnexpectedHostExitEventHandler()
        {
            var restart = false;
            try
            {
                LogWarning("Z-Wave JS client disconnected unexpectedly.");
                restart = true;
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }

            return restart;
        }

        /// <summary>
        /// The driver's callback returns at once while the work runs on a pool thread. Existing
        /// nodes are mapped before ZWaveJsClientInitialized is set and before a waiting Start is
        /// signalled, so Start sees a populated network.
        /// </summary>
        private void DriverReadyEventHandler()
        {
            Task.Run(() =>
            {
                try
                {
                    LogInfo("Z-Wave JS client successfully connected to server.");
                    // Removing before adding keeps exactly one subscription each if DriverReady
                    // fires again on the same client.
                    ZWaveJsClient.Controller.NodeAdded -= NodeAddedEventHandler;
                    ZWaveJsClient.Controller.NodeRemoved -= NodeRemovedEventHandler;
                    ZWaveJsClient.Controller.NodeAdded += NodeAddedEventHandler;
                    ZWaveJsClient.Controller.NodeRemoved += NodeRemovedEventHandler;

                    // Add device mappings for already existing nodes
                    foreach (ZWaveJS.NET.ZWaveNode node in ZWaveJsClient.Controller.Nodes.AsArray())
                    {
                        // A node that already has a mapping is refreshed with the current node
                        // object rather than duplicated.
                        AddDeviceMappingForNode(node);
                    }

                    ZWaveJsClientInitialized = true;


                    if (_zwaveJsClientInitEvent != null)
                    {
                        _zwaveJsClientInitEvent.Set();
                    }
                }
                catch (Exception ex)
                {
                    LogError(ex.Message);
                    LogDebug(ex.ToString());
                }
            });
        }

        /// <summary>
        /// Deletes the node's HS devices before dropping its mapping; a node without a mapping,
        /// such as the controller node, is left alone.
        /// </summary>
        private void RemoveDeviceMappingForNode(ZWaveNode node)
        {
            try
            {
                var mapping = FindDeviceMapping(node.id);
                if (mapping != null)
                {
                    mapping.DeleteHsDevices();

                    lock (_deviceMappingsLock)
                    {
                        _deviceMappings.Remove(node.id);
                    }
                }
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// The reason is only logged; removal is the same for every reason.
        /// </summary>
        private void NodeRemovedEventHandler(ZWaveNode node, RemoveNodeReason reason)
        {
            try
            {
                LogInfo($"Node {node.id} has been removed from the Z-Wave network, reason = {reason}");
                RemoveDeviceMappingForNode(node);
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// The controller node is skipped. A new node's mapping is added to the dictionary and
        /// announced through DeviceMappingAdded, then initialized, so listeners see it before its
        /// Init runs. A known node only gets its node object replaced.
        /// </summary>
        private void AddDeviceMappingForNode(ZWaveNode node)
        {
            try
            {
                if (node.isControllerNode)
                {
                    return;
                }

                var existing = FindDeviceMapping(node.id);
                if (existing == null)
                {
                    var mapping = new DeviceMapping(this, node);
                    lock (_deviceMappingsLock)
                    {
                        _deviceMappings.Add(node.id, mapping);
                    }

                    DeviceMappingAdded?.Invoke(mapping);

                    mapping.Init();
                }
                else
                {
                    existing.UpdateZWaveNode(node);
                }
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Takes the same path as startup mapping, so an included node that is already mapped is
        /// refreshed, not duplicated.
        /// </summary>
        private void NodeAddedEventHandler(ZWaveNode node, InclusionResultArgs args)
        {
            try
            {
                LogInfo($"Node {node.id} has been added to the Z-Wave network");
                AddDeviceMappingForNode(node);
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogDebug(ex.ToString());
            }
        }

        #endregion

        #region Device Configuration

        /// <summary>
        /// Retrieve the JUI Device configuration page
        /// </summary>
        /// <param name="deviceRef">Device reference</param>
        /// <returns>Device configuration page</returns>
        public string GetDeviceConfigPage(int deviceRef)
        {
            // Stays empty when the ref is a feature, belongs to another network, has no mapping,
            // or an error is thrown.
            var configPage = "";
            try
            {
                if (_hs.IsRefDevice(deviceRef))
                {
                    // Devices store their network's home id and node id as extra data; a device
                    // whose home id does not match this network is logged and skipped.
                    var homeId = Utils.GetExtraData(deviceRef, "home_id");

                    if (homeId == ZWaveHomeIdAsHex)
                    {
                        var nodeId = Convert.ToInt32(Utils.GetExtraData(deviceRef, "node_id"));
                        var mapping = FindDeviceMapping(nodeId);
                        if (mapping != null)
                        {
                            // The mapping builds the JUI page, which is serialised to JSON for HS.
                            configPage = mapping.GetConfigPage().ToJsonString();
                        }
                        else
                        {
                            LogError($"GetDeviceConfigPage: Cannot find device mapping for Node ID = {nodeId}");
                        }
                    }
                    else
                    {
                        LogError($"GetDeviceConfigPage: Unknown Home ID = {homeId}");
                    }
                }
                else
                {
                    LogError(
                        "GetDeviceConfigPage: There is no config page implemented for ZWavePlus features");
                }
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogTrace(ex.ToString());
            }

            return configPage;
        }

        /// <summary>
        /// Handle the submission of the JUI Device configuration page
        /// </summary>
        /// <param name="deviceConfigPage">Device configuration page</param>
        /// <param name="deviceRef">Device reference</param>
        /// <returns>True if successful</returns>
        public bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef)
        {
            // Starts true, so only the mapping's OnConfigChange can make it false.
            var result = true;
            try
            {
                if (_hs.IsRefDevice(deviceRef))
                {
                    var homeId = Utils.GetExtraData(deviceRef, "home_id");
                    if (homeId == ZWaveHomeIdAsHex)
                    {
                        var nodeId = Convert.ToInt32(Utils.GetExtraData(deviceRef, "node_id"));
                        var mapping = FindDeviceMapping(nodeId);
                        if (mapping != null)
                        {
                            result = mapping.OnConfigChange(deviceConfigPage);
                        }
                        else
                        {
                            LogError($"OnDeviceConfigChange: Cannot find device mapping for Node ID = {nodeId}");
                        }
                    }
                    else
                    {
                        LogError($"OnDeviceConfigChange: Unknown Home ID = {homeId}");
                    }
                }
                else
                {
                    LogError(
                        "OnDeviceConfigChange: There is no config page implemented for ZWavePlus features");
                }
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogTrace(ex.ToString());
            }

            return result;
        }

        #endregion

        #region ControlEvents

        /// <summary>
        /// Process control change events
        /// </summary>
        /// <param name="controlEvents"></param>
        public void ControlDevices(List<ControlEvent> controlEvents)
        {
            try
            {
                // Without a client nothing is dispatched, including events that belong to other
                // networks.
                if (ZWaveJsClient == null)
                {
                    LogError("Cannot send command because the ZWave JS client is not initialized");
                    return;
                }

                // Split by node and target ref
                var controlEventMap = new Dictionary<int, List<ControlEvent>>();
                // Groups events by node. E.g. events on refs of nodes 5, 5 and 7 give two lists,
                // so each mapping receives all of its events in one ControlDevice call.
                foreach (var controlEvent in controlEvents)
                {
                    var homeId = Utils.GetExtraData(controlEvent.TargetRef, "home_id");
                    if (homeId != ZWaveHomeIdAsHex)
                    {
                        // Only handle events for control events for ZWave devices from this controller
                        continue;
                    }

                    var nodeId = Convert.ToInt32(Utils.GetExtraData(controlEvent.TargetRef, "node_id"));
                    if (!controlEventMap.ContainsKey(nodeId))
                    {
                        controlEventMap[nodeId] = new List<ControlEvent>();
                    }

                    controlEventMap[nodeId].Add(controlEvent);
                }

                foreach (var entry in controlEventMap)
                {
                    // Each node has its own try, so one failing node does not stop the rest.
                    try
                    {
                        var mapping = FindDeviceMapping(entry.Key);
                        if (mapping != null)
                        {
                            mapping.ControlDevice(entry.Value);
                        }
                        else
                        {
                            LogError($"Cannot find device mapping for Node ID={entry.Key}");
                        }
                    }
                    catch (Exception ex)
                    {
                        LogError(ex.Message);
                        LogTrace(ex.ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogTrace(ex.ToString());
            }
        }
        #endregion

        #region UpdateStatusNow

        /// <summary>
        /// Returns NotFound for another network or an unknown node, Ok or ErrorGettingStatus from
        /// the mapping's poll, and UnknownError when an exception is thrown.
        /// </summary>
        public EPollResponse UpdateStatusNow(int devOrFeatRef)
        {
            try
            {
                var homeId = Utils.GetExtraData(devOrFeatRef, "home_id");
                if (homeId != ZWaveHomeIdAsHex)
                {
                    return EPollResponse.NotFound;
                }

                var nodeId = Convert.ToInt32(Utils.GetExtraData(devOrFeatRef, "node_id"));
                var mapping = FindDeviceMapping(nodeId);
                if (mapping != null)
                {
                    // No async method for this right now, so wrapping it
                    bool result;
                    // A device ref polls the whole node; any other ref is polled as a single
                    // feature.
                    if (_hs.IsRefDevice(devOrFeatRef))
                    {
                        // GetResult blocks this caller until the poll, awaited on a pool thread,
                        // completes.
                        result = Task.Run(async () => { return await mapping.PollDevice(); }).GetAwaiter().GetResult();
                    }
                    else
                    {
                        result = Task.Run(async () => { return await mapping.PollFeature(devOrFeatRef); }).GetAwaiter().GetResult();
                    }

                    if (result)
                    {
                        return EPollResponse.Ok;
                    }
                    else
                    {
                        return EPollResponse.ErrorGettingStatus;
                    }
                }

                return EPollResponse.NotFound;
            }
            catch (Exception ex)
            {
                LogError(ex.Message);
                LogTrace(ex.ToString());
            }

            // Failed
            return EPollResponse.UnknownError;
        }
        #endregion

        #region Helpers

        /// <summary>
        /// Linear search over a copy of the mappings; returns null when no mapping owns that device
        /// ref.
        /// </summary>
        public DeviceMapping GetDeviceMappingByDeviceRef(int dvRef)
        {
            return DeviceMappingsList?.FirstOrDefault(m => m.HsDeviceRef == dvRef);
        }

        /// <summary>
        /// Returns null when the node has no mapping.
        /// </summary>
        private DeviceMapping FindDeviceMapping(int nodeId)
        {
            lock (_deviceMappingsLock)
            {
                _deviceMappings.TryGetValue(nodeId, out var mapping);
                return mapping;
            }
        }

        public void SaveIniSetting(string key, string value)
        {
            _hs.SaveINISetting(_iniSection, key, value, _controller.IniFile);
        }

        public string GetIniSetting(string key, string defaultValue)
        {
            return _hs.GetINISetting(_iniSection, key, defaultValue, _controller.IniFile);
        }

        public string GetNvmBackupDir()
        {
            return "./Data/ZWavePlus/backups/nvm";
        }

        /// <summary>
        /// The copy is taken at the call, but sorting is deferred until the result is enumerated.
        /// </summary>
        public IOrderedEnumerable<DeviceMapping> GetDeviceMappingsSortedByFullName()
        {
            return DeviceMappingsList.OrderBy(d => d.FullName);
        }

        /// <summary>
        /// Returns false and drops the action while the network is disabled or before the driver is
        /// ready; otherwise returns the runner's own result.
        /// </summary>
        public bool QueueEventAction(EventActionBase action)
        {
            if (_disabled)
            {
                LogDebug($"Network disabled, ignoring action {action.ActionId} for event {action.EventName}");
                return false;
            }
            
            if (!ZWaveJsClientInitialized)
            {
                LogDebug($"Network not initialized, ignoring action {action.ActionId} for event {action.EventName}");
                return false;
            }

            return _eventActionRunner.QueueAction(action);
        }

        /// <summary>
        /// Collects the UI ports of every other network, so the port search does not give two
        /// embedded servers the same UI port.
        /// </summary>
        private List<int> GetAlreadyUsedUiPorts()
        {
            var usedPorts = new List<Int32>();
            foreach (var networkController in _controller.AllNetworkControllers)
            {
                if (networkController.Id == Id)
                {
                    // Ignore this network controller
                    continue;
                }
                
                usedPorts.Add(networkController.ZWaveJsUiPort);
            }

            return usedPorts;
        }

        /// <summary>
        /// Same as GetAlreadyUsedUiPorts, for websocket ports.
        /// </summary>
        private List<int> GetAlreadyUsedWsPorts()
        {
            var usedPorts = new List<Int32>();
            foreach (var networkController in _controller.AllNetworkControllers)
            {
                if (networkController.Id == Id)
                {
                    // Ignore this network controller
                    continue;
                }
                
                usedPorts.Add(networkController.ZWaveJsWsPort);
            }

            return usedPorts;
        }

        /// <summary>
        /// The plugin log gets the friendly name as a prefix when several networks are managed,
        /// e.g. "Upstairs: Stopping ZWave JS client."; listeners always get the bare line. If
        /// logging or a listener throws, the error goes straight to Logger, so it cannot recurse
        /// through this method.
        /// </summary>
        public void Log(string line, ELogType level)
        {
            try
            {
                Logger.Log(_controller.ManageMultipleNetworks ? $"{FriendlyName}: {line}" : line, level);
                LogListener?.Invoke(line, level);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        public void LogTrace(string line)
        {
            Log(line, ELogType.Trace);
        }

        public void LogDebug(string line)
        {
            Log(line, ELogType.Debug);
        }

        public void LogInfo(string line)
        {
            Log(line, ELogType.Info);
        }

        public void LogWarning(string line)
        {
            Log(line, ELogType.Warning);
        }

        public void LogError(string line)
        {
            Log(line, ELogType.Error);
        }

        /// <summary>
        /// Raised after a mapping enters the dictionary but before its Init runs.
        /// </summary>
        public event DeviceMappingAddedEvent DeviceMappingAdded;

        // Forward log events to listeners for UI Logs
        public event LogEvent LogListener;

        #endregion
    }
}
