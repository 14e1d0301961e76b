/*
 * Installs, configures, starts and supervises a Zigbee2MQTT bridge for the plugin. On Windows it
 * uses a locally installed Node.js; elsewhere it uses a Docker container. CheckInstallation is
 * meant to run before the other members: while it runs, IsInstalling is set and the config
 * accessors leave configuration.yaml alone. Start launches the bridge, waits for an "online" state
 * from the controller's MQTT client, and attaches an exit handler that restarts the bridge after
 * an unexpected exit. Stop sets _stopCalled so that no restart is scheduled. Every config getter
 * and setter goes through the shared _config dictionary, which LoadConfig reloads from disk at
 * most once every 2 seconds unless forced.
 */
using HSPI_ZigbeePlus.Util;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Management;
using System.Net;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using YamlDotNet.Core;
using YamlDotNet.Serialization;
using YamlDotNet.Serialization.EventEmitters;
using Version = System.Version;

namespace HSPI_ZigbeePlus
{
    class Z2MServer
    {
        /// <summary>
        /// With process group 0, the event goes to every process attached to this console;
        /// StopWindowsProcess uses this to deliver Ctrl+C to the node child.
        /// </summary>
        [DllImport("kernel32.dll")]
        static extern bool GenerateConsoleCtrlEvent(uint dwCtrlEvent, uint dwProcessGroupId);

        [DllImport("kernel32.dll", SetLastError = true)]
        static extern bool AttachConsole(uint dwProcessId);

        [DllImport("kernel32.dll", SetLastError = true, ExactSpelling = true)]
        static extern bool FreeConsole();

        // A delegate type to be used as the handler routine for SetConsoleCtrlHandler.
        private delegate Boolean ConsoleCtrlDelegate(uint CtrlType);

        // An enumerated type for the control messages
        // sent to the handler routine.
        internal const int CTRL_C_EVENT = 0;

        // Import the SetConsoleCtrlHandler function from kernel32.dll
        [DllImport("kernel32.dll")]
        static extern Boolean SetConsoleCtrlHandler(ConsoleCtrlDelegate HandlerRoutine, bool Add);

        // Version information about Node and Z2M
        // On Windows we install the node version specified below
        // On Linux we install the latest node 22.x version (except for Debian 10 or older which only support up to 18.x)
        private const string INSTALL_WINDOWS_NODEJS_VERSION = "22.15.0";
        /// <summary>
        /// This single version string drives installation. It is the Docker image tag, the argument
        /// passed to both install scripts, and the value saved to the INI file. CheckInstallation
        /// compares it with the INI value to decide on reinstalling; for example, an installed
        /// "2.3.0" is lower than "2.4.0", so it reinstalls.
        /// </summary>
        private const string Z2M_VERSION = "2.4.0";

        // Files and paths, use of './' to be able to display paths in logs
        private const string PLUGIN_BIN_DIR = "./bin/ZigbeePlus";
        /// <summary>
        /// Paths are relative to the process working directory, so every step assumes the plugin
        /// runs from its host's root folder.
        /// </summary>
        private const string PLUGIN_DATA_DIR = "./Data/ZigbeePlus";
        /// <summary>
        /// Windows starts node from this folder, and CheckInstallation treats its node_modules
        /// subfolder as proof that Zigbee2MQTT is installed on Windows.
        /// </summary>
        private const string Z2M_INSTALL_DIR = "./bin/ZigbeePlus/zigbee2mqtt";
        private const string Z2M_OLD_INSTALL_DIR = "./Data/ZigbeePlus/zigbee2mqtt";
        /// <summary>
        /// The same folder is passed as ZIGBEE2MQTT_DATA on Windows and mounted as /app/data in
        /// Docker, so both modes read one configuration.yaml. ZipData also archives it.
        /// </summary>
        private const string Z2M_DATA_DIR = "./Data/ZigbeePlus/zigbee2mqtt/data";
        /// <summary>
        /// LoadConfig reads this file and SaveConfig rewrites it whole, so any comments or key
        /// order a user put in it do not survive a save.
        /// </summary>
        private const string Z2M_CONFIG_FILE = "./Data/ZigbeePlus/zigbee2mqtt/data/configuration.yaml";
        private const string Z2M_EXAMPLE_CONFIG_FILE = "./bin/ZigbeePlus/zigbee2mqtt/data/configuration.example.yaml";

        // Name of the Docker container for Z2M
        private const string Z2M_DOCKER_CONTAINER_NAME = "zigbee2mqtt";

        // See https://docs.docker.com/engine/network/
        private const string DOCKER0_BRIDGE_IP_ADDRESS = "172.17.0.1";

        // Zigbee2MQTT process on Windows
        private Process? _z2mProcess;

        // Zigbee2MQTT configuration
        private Dictionary<string, object>? _config;
        /// <summary>
        /// Starts at DateTime.MinValue, so the first LoadConfig always sees far more than 2 seconds
        /// elapsed and reads the file.
        /// </summary>
        private DateTime _lastConfigLoad;

        // Signals
        private ManualResetEvent? _onlineEvent;
        /// <summary>
        /// Both events are recreated on each Start. Start blocks until whichever fires first, and
        /// Stop sets _stopEvent so that a Start still waiting returns early.
        /// </summary>
        private ManualResetEvent? _stopEvent;

        // Controller instance
        private Controller _controller = Controller.GetInstance();

        // Indicates if this instance is currently starting the background process
        public bool IsStarting { get; private set; }

        /// <summary>
        /// On Docker this is the host PID of the container's main process, as reported by docker
        /// inspect, not a node process started by this class.
        /// </summary>
        public string NodePid => _z2mProcess?.Id.ToString() ?? "Unknown";
        /// <summary>
        /// A freshly launched process that has already died reports false here, the same as a null
        /// process.
        /// </summary>
        public bool IsRunning => _z2mProcess != null && !_z2mProcess.HasExited;
        /// <summary>
        /// Stop sets this and Start clears it. OnZ2MProcessExited and a failed Start schedule a
        /// restart only while it is false.
        /// </summary>
        private bool _stopCalled;

        /// <summary>
        /// While this is true, every config getter returns its default and every setter does
        /// nothing, because the configuration file may not exist yet.
        /// </summary>
        public bool IsInstalling { get; private set; }

        /// <summary>
        /// Progress marker for CheckInstallation and its helpers, exposed through InstallationStep.
        /// It is reset to None when CheckInstallation ends, whether it succeeded or failed.
        /// </summary>
        public enum EInstallationStep
        {
            None,
            NodeJsCheck,
            NodeJsDownload,
            NodeJsInstall,
            Z2MCheck,
            Z2MInstall,
            Z2MConfig,
            Z2MDeleteOldInstall
        }
        public EInstallationStep InstallationStep { get; private set; }

        public Z2MServer()
        {
        }

        /// <summary>
        /// Returns true only when a process handle was found, even if the bridge never reported
        /// "online" within the wait. Returns false when no adapter port is configured, when the
        /// bridge is already running or starting, when no process was found, or on any exception.
        /// </summary>
        public bool Start()
        {
            bool ret = false;
            try
            {
                // Cleared first so that a Stop from an earlier run does not suppress the retry
                // scheduled below.
                _stopCalled = false;

                // Is adapter configured?
                string port = GetSerialPort();
                // GetSerialPort returns "" when the file has no serial port and also while
                // IsInstalling is set, so a start request during installation is refused here.
                if (string.IsNullOrEmpty(port))
                {
                    Logger.LogWarning("Zigbee adapter is not configured, ignoring start request for Zigbee2MQTT.");
                    return ret;
                }

                // Don't start if already started
                if (this.IsRunning)
                {
                    Logger.LogWarning("Zigbee2MQTT is already running, ignoring start request.");
                    return ret;
                }

                // Don't start if already star is already in progress
                if (this.IsStarting)
                {
                    Logger.LogWarning("Zigbee2MQTT is already starting, ignoring new start request.");
                    return ret;
                }

                // This instance starts the background process
                IsStarting = true;

                // Both events are created before the client handler is attached, because
                // BridgeStateEventHandler sets _onlineEvent without a null check.
                Logger.LogInfo("Starting Zigbee2MQTT server (adapter=" + port + ")");

                // Start ManualResetEvent used to check if Zigbee2MQTT bridge goes online
                _onlineEvent = new ManualResetEvent(false);
                _stopEvent = new ManualResetEvent(false);
                // Subscribing before the launch means an "online" state published while the
                // process starts is not missed. The finally block removes the handler again.
                _controller.Zigbee2MqttClient.BridgeStateEvent += BridgeStateEventHandler;

                // Windows runs node directly; every other platform runs the Zigbee2MQTT Docker
                // image.
                if (Utils.IsRunningOnWindows())
                {
                    _z2mProcess = StartZ2MWindows();
                }
                else
                {
                    _z2mProcess = StartZ2MDockerContainer();
                }

                // The array order fixes the WaitAny result: 0 means online, 1 means stop, and
                // WaitHandle.WaitTimeout means 60 s passed with neither event.
                WaitHandle[] waitingEvents = { _onlineEvent, _stopEvent };
                // Wait up to 1 minute for Z2M to go online
                int raised = WaitHandle.WaitAny(waitingEvents, 60000);
                // The wait result is only logged. Whether the start counts as a success depends on
                // whether a process handle exists.
                if (raised == 0)
                {
                    Logger.LogDebug("Online event received.");
                }
                else if (raised == 1)
                {
                    Logger.LogDebug("Stop event received.");
                }
                else
                {
                    Logger.LogDebug("No online event received after waiting 60s.");
                }

                // Not able to find Z2M?
                if (_z2mProcess == null)
                {
                    // A null handle after Stop was called is expected, so a retry is scheduled
                    // only when no stop was requested.
                    if (!_stopCalled)
                    {
                        Logger.LogWarning("Zigbee2MQTT failed to start, cannot find process. Check the Zigbee2MQTT logs in ./Data/ZigbeePlus/zigbee2mqtt/data/log for more information.");

                        // Retry in 2 minutes
                        RestartWithDelay(TimeSpan.FromMinutes(2));
                    }
                }
                else
                {
                    // Exited only fires when EnableRaisingEvents is set, and the handler is
                    // attached after the wait, so an exit during the 60 s wait does not reach
                    // OnZ2MProcessExited.
                    Logger.LogInfo($"Zigbee2MQTT started successfully, monitoring process pid={_z2mProcess.Id}.");

                    // Monitor to detect if the server fails
                    _z2mProcess.EnableRaisingEvents = true;
                    _z2mProcess.Exited += OnZ2MProcessExited;

                    ret = true;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            finally
            {
                // Runs on every path, including the early returns, so a failed or refused start
                // never leaves IsStarting stuck at true or a stale handler attached.
                this.IsStarting = false;
                _controller.Zigbee2MqttClient.BridgeStateEvent -= BridgeStateEventHandler;
            }

            return ret;
        }

        /// <summary>
        /// The shutdown sequence is a graceful signal first, then a wait for the process to exit,
        /// then Kill if it is still alive. Exceptions are logged and not thrown.
        /// </summary>
        public void Stop()
        {
            try
            {
                // Set before the process is signalled, so the Exited handler that fires during
                // this shutdown sees it and does not restart.
                _stopCalled = true;

                // Running?
                if (_z2mProcess != null && !_z2mProcess.HasExited)
                {
                    Logger.LogInfo("Stopping Zigbee2MQTT server");

                    // We want to call Stop in our exit hook. The problem is that HomeSeer is stopping and therefore
                    // the HomeSeer localhost web server is no more available. As a consequence all our web calls to
                    // the MQTT broker are failing.
                    //
                    // Based on this, this means that Zigbee2MQTT will not be able to disable the Zigbee network, properly
                    // stop, and then exit. The following happens: 
                    // 1 - Zigbee2MQTT starts and launches a timer to disable MQTT joining in the Zigbee network in 254s seconds
                    // 2 - Z2M checks the MQTT network key or generates it if it is set to GENERATE
                    // 3 - Since HomeSeer web server is no more accepting connections, Z2M is not able to finish the setup
                    //     (check if MQTT network key is different, disable MQTT joining in the Zigbee network sequence) and
                    //     exits.
                    //
                    // As a consequence, we send first the termination signal to the Node process for a graceful shutdown.
                    // Then we wait for the Node process to exit properly.
                    // If not, we finally brute force kill the process.

                    // Stop
                    if (Utils.IsRunningOnWindows())
                    {
                        // The timeout is in milliseconds, so node gets 20 s to handle Ctrl+C
                        // before the kill below.
                        StopWindowsProcess(_z2mProcess, 20000);
                    }
                    else
                    {
                        // docker stop waits for the container to end; because the container was
                        // run with --rm, Docker also removes it, freeing the fixed name for the
                        // next run.
                        StopZ2MDockerContainer();
                    }

                    // Timeout waiting for process to exit grafefully
                    // Brute force
                    if (!_z2mProcess.HasExited)
                    {
                        Logger.LogDebug($"Killing Zigbee2MQTT process {_z2mProcess.Id}");
                        // Reached only when the graceful path did not end the process within its
                        // wait.
                        _z2mProcess.Kill();
                    }

                    // Clearing the handle makes IsRunning false and NodePid report "Unknown".
                    _z2mProcess = null;
                }

                // Signalled even when nothing was running, so a Start that is blocked in WaitAny
                // is released.
                _stopEvent?.Set();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Callers do not await this task, so they return at the first await and Start runs later.
        /// A delay of zero or less skips the wait and calls Start immediately on the caller's
        /// thread.
        /// </summary>
        private async Task RestartWithDelay(TimeSpan delay)
        {
            // Wait and retry
            if (delay.TotalSeconds > 0) 
            {
                Logger.LogInfo($"Waiting {delay.TotalSeconds}s before attempting to restart Zigbee2MQTT");
                await Task.Delay(delay);
            }
            Start();
        }

        /// <summary>
        /// Runs when the monitored process ends, because Start set EnableRaisingEvents. After an
        /// unexpected exit, it logs what it can and retries after 20 s.
        /// </summary>
        private void OnZ2MProcessExited(object? sender, EventArgs e)
        {
            try
            {
                if (!_stopCalled)
                {
                    Logger.LogWarning("Zigbee2MQTT server has exited unexpectedly");

                    try
                    {
                        // The exit details are best effort: any exception while reading them is
                        // swallowed, so the restart below is still scheduled.
                        Logger.LogDebug($"Exit time    : {_z2mProcess!.ExitTime}");
                        Logger.LogDebug($"Exit code    : {_z2mProcess!.ExitCode}");
                        Logger.LogDebug($"Elapsed time : {Math.Round((_z2mProcess!.ExitTime - _z2mProcess.StartTime).TotalSeconds)} s");
                    }
                    catch (Exception)
                    {
                    }

                    // Retry in 20s
                    RestartWithDelay(TimeSpan.FromSeconds(20));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Brings the installation up to date. It checks Node.js (Windows only), removes older
        /// installs when the saved version calls for it, reinstalls Zigbee2MQTT when needed, saves
        /// the version, and then makes sure a configuration file exists. Errors are logged, not
        /// thrown.
        /// </summary>
        public void CheckInstallation()
        {
            try
            {
                this.InstallationStep = EInstallationStep.None;

                this.IsInstalling = true;

                // Check if Node.js is installed and download/install it if not the case
                bool nodeInstall = false;
                // On Linux Zigbee2MQTT runs inside the Docker image, so no Node.js on the host is
                // checked or installed.
                if (Utils.IsRunningOnWindows())
                {
                    nodeInstall = CheckNodeJsInstallation();
                }

                // Check if Zigbee2MQTT is installed
                this.InstallationStep = EInstallationStep.Z2MCheck;
                // Installation is detected by the node_modules folder on Windows and by a local
                // Docker image with the exact Z2M_VERSION tag elsewhere. A Linux host holding only
                // an older image therefore counts as not installed.
                bool z2mInstall = false;

                // Is Z2M installed?
                bool isZ2MInstalled = Utils.IsRunningOnWindows() ? Directory.Exists("./bin/ZigbeePlus/zigbee2mqtt/node_modules") : this.IsZ2MDockerImageInstalled(Z2M_VERSION);

                // Installed version
                string? installedVersion = _controller.HS.GetINISetting("ZIGBEE2MQTT", "version", "", _controller.IniFile);

                // On Windows Z2M older than 2.1.3 was installed in ./Data/ZigbeePlus/zigbee2mqtt
                // The resulting version installed makes include the old one
                // v 2.1.4 is installed in ./bin/ZigbeePlus/zigbee2mqtt
                if (!string.IsNullOrEmpty(installedVersion) && (Version.Parse("2.1.3") > Version.Parse(installedVersion)))
                {
                    // Delete old z2m install in ./Data/ZigbeePlus/zigbee2mqtt/...
                    DeleteOldZ2MInstall();

                    // Z2M will be re-installed
                }

                // On Linux Z2M runs in Docker since 2.3.0, delete the previous non-Docker install
                if (!Utils.IsRunningOnWindows()
                        && !string.IsNullOrEmpty(installedVersion)
                        && (Version.Parse("2.3.0") > Version.Parse(installedVersion)))
                {
                    // Removes the pre-Docker folder under bin when the saved version is below
                    // 2.3.0. The Docker install below then replaces it.
                    DeleteNonDockerZ2MInstall();
                }

                // Example with Zigbee2MQTT present: a saved version of "2.4.0" and no Node.js
                // install means no reinstall. A saved "2.1.4", an empty value, or a Node.js
                // install just attempted each forces a reinstall.
                if (isZ2MInstalled)
                {
                    // 1st time install or requirement for Nodejs install or version update?
                    if (nodeInstall
                        ||
                        string.IsNullOrEmpty(installedVersion)
                        ||
                        Version.Parse(Z2M_VERSION) > Version.Parse(installedVersion))
                    {
                        z2mInstall = true;
                    }
                }
                else
                {
                    z2mInstall = true;
                }

                if (z2mInstall)
                {
                    // The firewall rule is added only after a (re)install; CreateFirewallRule does
                    // nothing off Windows.
                    DownloadAndInstallZ2M();

                    CreateFirewallRule();
                }

                // Store version
                _controller.HS.SaveINISetting("ZIGBEE2MQTT", "version", Z2M_VERSION, _controller.IniFile);

                // Ensure final directory exists
                if (!Directory.Exists(Z2M_DATA_DIR))
                {
                    // Created before the config is written because File.WriteAllText does not
                    // create missing folders.
                    Directory.CreateDirectory(Z2M_DATA_DIR);
                }

                // Check if configurtion exists
                if (!File.Exists(Z2M_CONFIG_FILE))
                {
                    // A default is written only when no file exists, so an existing configuration,
                    // including the adapter port, is kept.
                    CreateDefaultConfig();
                }
                // Check if config file needs updating
                // (to take into account change of IP for MQTT server)
                else if (!Utils.IsRunningOnWindows()
                        && !string.IsNullOrEmpty(installedVersion)
                        && (Version.Parse("2.3.0") > Version.Parse(installedVersion)))
                {
                    // A configuration written before the Docker move still points MQTT at
                    // loopback. From inside the container, loopback is the container itself, so
                    // the broker address is rewritten.
                    UpdateConfigForDocker();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            finally
            {
                // Cleared on every path so the config accessors and Start work again even after a
                // failed install.
                this.IsInstalling = false;
                this.InstallationStep = EInstallationStep.None;
            }
        }

        /// <summary>
        /// Only the exact state "online" releases Start. Any other state value is ignored and the
        /// wait continues until stop or timeout.
        /// </summary>
        private void BridgeStateEventHandler(object? sender, Zigbee2MqttNet.Events.BridgeStateEventArgs e)
        {
            try
            {
                if (e.State == "online")
                {
                    _onlineEvent!.Set();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Throttles disk reads: a call within 2 s of the last successful load reuses _config
        /// unless forceLoad is set. When reading or parsing fails, the error is logged and _config
        /// keeps its previous value, which is null if no load has succeeded yet.
        /// </summary>
        private void LoadConfig(bool forceLoad = false)
        {
            try
            {
                // Load if:
                // - forced to reload
                // - not yet loaded
                // - last config file load was more than 2 seconds ago
                if (forceLoad || (_lastConfigLoad == null) || (DateTime.Now.Subtract(_lastConfigLoad) > TimeSpan.FromSeconds(2)))
                {
                    Logger.LogDebug("Loading Z2M config from " + Z2M_CONFIG_FILE);

                    // Read Zigbee2MQTT configuration
                    IDeserializer deserializer = new DeserializerBuilder().WithAttemptingUnquotedStringTypeDeserialization().Build();
                    // With this option, unquoted scalars become numbers or booleans. For example,
                    // port: 8080 is read as a number, which is why GetFrontendPort converts it
                    // with Convert.ToInt32. Nested mappings come back as Dictionary<object,
                    // object>, which is the type every accessor casts to.
                    string yaml = File.ReadAllText(Z2M_CONFIG_FILE);
                    _config = deserializer.Deserialize<Dictionary<string, object>>(yaml);

                    // Save Last config load
                    _lastConfigLoad = DateTime.Now;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Writes every string value single-quoted, so strings that look like numbers or booleans
        /// stay strings when LoadConfig reads them back with unquoted type deserialization. For
        /// example, a password of 1234 is written as '1234' and reloads as text, not as an integer.
        /// </summary>
        private class SingleQuoteStringEventEmitter : ChainedEventEmitter
        {
            public SingleQuoteStringEventEmitter(IEventEmitter nextEmitter)
                : base(nextEmitter)
            {
            }

            public override void Emit(ScalarEventInfo eventInfo, IEmitter emitter)
            {
                // Only scalars whose source type is string are restyled; integers and booleans
                // such as port or enabled keep the default plain style.
                if (eventInfo.Source.Type == typeof(string))
                {
                    eventInfo.Style = YamlDotNet.Core.ScalarStyle.SingleQuoted;
                }

                base.Emit(eventInfo, emitter);
            }
        }

        /// <summary>
        /// Serializes all of _config over the file, then forces a reload. After the reload, nested
        /// sections are the Dictionary&lt;object, object&gt; instances the accessors cast to, even
        /// when _config was just built with Dictionary&lt;string, object&gt; by
        /// CreateDefaultConfig.
        /// </summary>
        private void SaveConfig()
        {
            try
            {
                // Save modified config
                Logger.LogDebug("Saving Z2M config to " + Z2M_CONFIG_FILE);
                // The emitter is chained in front of the default emitters, so it sees each scalar
                // first and passes it on with the quoting style changed.
                var serializer = new SerializerBuilder().WithEventEmitter(nextEmitter => new SingleQuoteStringEventEmitter(nextEmitter)).Build();
                File.WriteAllText(Z2M_CONFIG_FILE, serializer.Serialize(_config));

                // Reload the config
                LoadConfig(true);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Builds a minimal configuration. The serial port is left empty, so Start refuses to run
        /// until SetSerialPort stores one.
        /// </summary>
        private void CreateDefaultConfig()
        {
            try
            {
                this.InstallationStep = EInstallationStep.Z2MConfig;

                // The broker address and port come from the controller. Base topic, frontend port
                // and MQTT server are the only values taken from the environment; the rest are
                // fixed.
                string? effectiveMqttIP = _controller.MqttBrokerIpAddress;

                // Get the first free port between 8080 and 8099
                int port = Utils.GetFirstFreePort(8080, 8099);
                // A result of 0 is treated as no free port in 8080 to 8099, and 8080 is then
                // written anyway.
                if (port == 0)
                {
                    Logger.LogWarning("Cannot find a free port between 8080 and 8099 for the Zigbee2MQTT Front-End.");
                    port = 8080;
                }

                // Docker bridge IP?
                if (!Utils.IsRunningOnWindows())
                {
                    if ((effectiveMqttIP == "127.0.0.1") || (effectiveMqttIP == "localhost"))
                    {
                        effectiveMqttIP = DOCKER0_BRIDGE_IP_ADDRESS;
                    }
                }

                // Fill structure and save it        
                _config = new Dictionary<string, object>();
                _config["version"] = 4;
                _config["homeassistant"] = new Dictionary<string, object>()
                {
                    { "enabled", false}
                };
                _config["frontend"] = new Dictionary<string, object>()
                {
                    { "enabled", true},
                    { "port", port}
                };
                // A null base topic from the controller is written as an empty string, not
                // omitted.
                _config["mqtt"] = new Dictionary<string, object>()
                {
                    { "base_topic", _controller.Zigbee2MqttBaseTopic ?? ""},
                    { "server", string.Format("mqtt://{0}:{1}", effectiveMqttIP, _controller.MqttBrokerPort)}
                };
                // The empty port is what makes GetSerialPort return "" and Start refuse. The
                // adapter type defaults to "ember" and can be changed through SetAdapterType.
                _config["serial"] = new Dictionary<string, object>()
                {
                    { "port", ""},
                    { "adapter", "ember"}
                };
                // GENERATE tells Zigbee2MQTT to create these network values itself on first start.
                _config["advanced"] = new Dictionary<string, object>()
                {
                    { "pan_id", "GENERATE"},
                    { "ext_pan_id", "GENERATE"},
                    { "network_key", "GENERATE"},
                };

                // Saving also reloads, so _config afterwards holds the parsed form of this
                // dictionary.
                SaveConfig();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Only the MQTT server entry changes, and only when the controller's broker is on
        /// loopback. The file is saved again in either case, which also reapplies single quoting to
        /// every string value.
        /// </summary>
        private void UpdateConfigForDocker()
        {
            try
            {
                this.InstallationStep = EInstallationStep.Z2MConfig;

                // Reload Z2M configuration
                LoadConfig(true);

                // Update mqtt server IP?
                if ((_controller.MqttBrokerIpAddress == "127.0.0.1") || (_controller.MqttBrokerIpAddress == "localhost"))
                {
                    // A file with no mqtt section gets one, so the cast below always finds a map.
                    if (!_config!.ContainsKey("mqtt"))
                    {
                        _config!["mqtt"] = new Dictionary<object, object>();
                    }

                    // The cast holds because LoadConfig(true) has just parsed the file into nested
                    // Dictionary<object, object> maps.
                    var mqttConfig = (Dictionary<object, object>)_config!["mqtt"];
                    mqttConfig["server"] = string.Format("mqtt://{0}:{1}", DOCKER0_BRIDGE_IP_ADDRESS, _controller.MqttBrokerPort);
                }

                SaveConfig();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// True only off Windows for an absolute path; for example, "/dev/ttyACM0" is true and
        /// "COM3" or "" is false. Only such paths are mapped into the container as devices.
        /// </summary>
        private bool IsLinuxSerialPort(string port)
        {
            if (Utils.IsRunningOnWindows())
            {
                return false;
            }
            if (string.IsNullOrEmpty(port))
            {
                return false;
            }
            return port.StartsWith("/");
        }

        /// <summary>
        /// Returns "" while installing, when the file has no serial section, or when that section
        /// has no port key.
        /// </summary>
        public string GetSerialPort()
        {
            string port = "";

            // While installing the config file may not exist
            if (!this.IsInstalling)
            {
                LoadConfig();

                if (_config!.ContainsKey("serial"))
                {
                    Dictionary<object, object> serial = (Dictionary<object, object>)_config["serial"];
                    if (serial.ContainsKey("port"))
                    {
                        // The value is cast straight to string; single-quoted saving keeps a
                        // stored port as text on reload.
                        port = (string)serial["port"];
                    }
                }
            }

            return port;
        }

        /// <summary>
        /// Does nothing while IsInstalling is set; otherwise it creates the serial section if
        /// needed and saves at once.
        /// </summary>
        public void SetSerialPort(string port)
        {
            // While installing the config file may not exist
            if (!this.IsInstalling)
            {
                LoadConfig();

                if (!_config!.ContainsKey("serial"))
                {
                    _config!["serial"] = new Dictionary<object, object>();
                }

                var serialConfig = (Dictionary<object, object>)_config!["serial"];
                serialConfig["port"] = port;

                SaveConfig();
            }
        }

        /// <summary>
        /// Same lookup as GetSerialPort, but for the adapter key under serial; it returns "" in the
        /// same cases.
        /// </summary>
        public string GetAdapterType()
        {
            string adapter = "";

            // While installing the config file may not exist
            if (!this.IsInstalling)
            {
                LoadConfig();

                if (_config!.ContainsKey("serial"))
                {
                    Dictionary<object, object> serial = (Dictionary<object, object>)_config["serial"];
                    if (serial.ContainsKey("adapter"))
                    {
                        adapter = (string)serial["adapter"];
                    }
                }
            }

            return adapter;
        }

        /// <summary>
        /// Mirrors SetSerialPort for the adapter key; the value is saved immediately.
        /// </summary>
        public void SetAdapterType(string adapter)
        {
            // While installing the config file may not exist
            if (!this.IsInstalling)
            {
                LoadConfig();

                if (!_config!.ContainsKey("serial"))
                {
                    _config!["serial"] = new Dictionary<object, object>();
                }

                var serialConfig = (Dictionary<object, object>)_config!["serial"];
                serialConfig["adapter"] = adapter;

                SaveConfig();
            }
        }

        /// <summary>
        /// Rewrites the server, user and password entries together. Off Windows, a loopback broker
        /// address is swapped for the Docker bridge address, as in CreateDefaultConfig.
        /// </summary>
        public void SetMqttServer(string ipAddress, int port, string username, string password)
        {
            // While installing the config file may not exist
            if (!this.IsInstalling)
            {
                if (!Utils.IsRunningOnWindows())
                {
                    if ((ipAddress == "127.0.0.1") || (ipAddress == "localhost"))
                    {
                        ipAddress = DOCKER0_BRIDGE_IP_ADDRESS;
                    }
                }

                LoadConfig();

                if (!_config!.ContainsKey("mqtt"))
                {
                    _config["mqtt"] = new Dictionary<object, object>();
                }

                var mqttConfig = (Dictionary<object, object>)_config["mqtt"];
                mqttConfig["server"] = string.Format("mqtt://{0}:{1}", ipAddress, port);
                mqttConfig["user"] = username;
                mqttConfig["password"] = password;

                SaveConfig();
            }
        }

        /// <summary>
        /// Falls back to 8080 while installing or when the file has no frontend port.
        /// Convert.ToInt32 accepts either a parsed number or a quoted string such as '8090'.
        /// </summary>
        private int GetFrontendPort()
        {
            int port = 8080;

            // While installing the config file may not exist
            if (!this.IsInstalling)
            {
                LoadConfig();

                if (_config!.ContainsKey("frontend"))
                {
                    Dictionary<object, object> frontend = (Dictionary<object, object>)_config["frontend"];
                    if (frontend.ContainsKey("port"))
                    {
                        port = Convert.ToInt32(frontend["port"]);
                    }
                }
            }

            return port;
        }

        /// <summary>
        /// Example: with the system folder at "C:\Windows\system32", the root is "C:\" and the
        /// result is "C:\Program Files\nodejs".
        /// </summary>
        private string GetNodeJsWindowsPath()
        {
            // Node.js is installed in %SystemDrive%\Program Files\nodejs
            string root = Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System));
            return $"{root}Program Files\\nodejs";
        }

        /// <summary>
        /// Returns true when an install was attempted, whether or not it succeeded.
        /// CheckInstallation uses that result to force a Zigbee2MQTT reinstall.
        /// </summary>
        private bool CheckNodeJsInstallation()
        {
            bool installAttempted = false;

            try
            {
                this.InstallationStep = EInstallationStep.NodeJsCheck;

                if (Utils.IsRunningOnWindows())
                {
                    // Ensure node.js is in the Path
                    var nodePath = GetNodeJsWindowsPath();
                    // Don't use:
                    // Environment.GetEnvironmentVariable("Path", EnvironmentVariableTarget.User);
                    // Messes with the user's path: %USERPROFILE%\AppData\Local\Microsoft\WindowsApps
                    var path = Environment.GetEnvironmentVariable("Path");
                    // The change only affects this process and the children it starts later. That
                    // lets "node" resolve in the cmd shells used here, even right after an MSI
                    // install that this already-running process would not otherwise see.
                    if (!path.Contains(nodePath))
                    {
                        Logger.LogDebug("Setting NodeJs in the Path");
                        var newPath = path + ";" + nodePath;
                        Environment.SetEnvironmentVariable("Path", newPath);
                    }
                }

                bool installNodeJs = true;

                // Check node version
                var nodeVersion = GetNodeJsInstalledVersion();
                // Null means node could not be run or printed no version, so it is installed.
                if (nodeVersion == null)
                {
                    Logger.LogInfo("Node.js is not installed.");
                }
                else
                {
                    Logger.LogInfo($"Node.js version {nodeVersion} is installed.");

                    // Version is installed, is it high enough?
                    var minVersion = GetMinimumNodeJsVersion();
                    // Example: an installed 20.11.1 is below 22.0, so Node.js is installed. On
                    // Debian 10 the minimum is 18.0, so 18.19.0 is accepted.
                    if (nodeVersion >= minVersion)
                    {
                        installNodeJs = false;
                    }
                }

                if (installNodeJs)
                {
                    DownloadAndInstallNodeJs();
                    installAttempted = true;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return installAttempted;
        }

        /// <summary>
        /// Runs node through a shell and parses its version line after the leading "v". Any other
        /// output, or any failure to start or parse, gives null.
        /// </summary>
        private static Version? GetNodeJsInstalledVersion()
        {
            Version? version = null;

            try
            {
                ProcessStartInfo start = new ProcessStartInfo();
                if (!Utils.IsRunningOnWindows())
                {
                    start.FileName = "/bin/bash";
                    start.Arguments = "-c \"node -v\"";
                }
                else
                {
                    start.FileName = "cmd.exe";
                    start.Arguments = "/C node --version";
                }

                start.RedirectStandardOutput = true;
                start.UseShellExecute = false;

                Process proc = new Process { StartInfo = start };
                proc.Start();
                var sOutput = proc.StandardOutput.ReadToEnd();

                // v16.13.2
                if (sOutput.StartsWith("v"))
                {
                    version = new Version(sOutput.Substring(1));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return version;
        }

        /// <summary>
        /// On Linux it runs the bundled install script with the major version only; on Windows it
        /// downloads and silently installs a fixed MSI. A non-zero exit code is logged as an error,
        /// not thrown.
        /// </summary>
        private void DownloadAndInstallNodeJs()
        {
            try
            {
                if (!Utils.IsRunningOnWindows())
                {
                    this.InstallationStep = EInstallationStep.NodeJsInstall;

                    Version? minNodeJsVersion = GetMinimumNodeJsVersion();

                    ChangeLinuxFileAccessRights("./bin/ZigbeePlus/install_nodejs.sh", "755");

                    ProcessStartInfo start = new ProcessStartInfo();
                    start.FileName = "/bin/bash";
                    // The script gets just the major number, for example 22 or 18 on older Debian.
                    start.Arguments = $"-c \"{PLUGIN_BIN_DIR}/install_nodejs.sh {minNodeJsVersion.Major}\"";
                    start.RedirectStandardOutput = true;
                    start.RedirectStandardError = true;
                    start.UseShellExecute = false;
                    Process proc = new Process();
                    proc.OutputDataReceived += (s, e) =>
                    {
                        if (!String.IsNullOrEmpty(e?.Data))
                            Logger.LogInfo("install_nodejs: " + e.Data);
                    };
                    proc.ErrorDataReceived += (s, e) =>
                    {
                        if (!String.IsNullOrEmpty(e?.Data))
                            Logger.LogInfo("install_nodejs: stdout: " + e.Data);
                    };

                    proc.StartInfo = start;
                    proc.Start();
                    // Asynchronous reading starts before WaitForExit, so the handlers drain both
                    // pipes while the script runs.
                    proc.BeginOutputReadLine();
                    proc.BeginErrorReadLine();
                    proc.WaitForExit();
                    if (proc.ExitCode == 0)
                    {
                        Logger.LogInfo($"Node.js version {minNodeJsVersion.Major}.x installed successfully.");
                    }
                    else
                    {
                        Logger.LogError($"Node.js version {minNodeJsVersion.Major}.x installation exited with code {proc.ExitCode}.");
                    }
                }
                else
                {
                    // Windows

                    this.InstallationStep = EInstallationStep.NodeJsDownload;

                    // Specific nodejs version for Windows
                    string nodeJsVersion = INSTALL_WINDOWS_NODEJS_VERSION;

                    // Example: "node-v22.15.0-x64.msi", saved under Temp and fetched from the
                    // matching dist folder.
                    string nodeJsInstallerFile = "node-v" + nodeJsVersion + "-x64.msi";
                    string nodeJsDownloadFile = "Temp\\" + nodeJsInstallerFile;
                    string nodeJsDownloadUrl = "https://nodejs.org/dist/v" + nodeJsVersion + "/" + nodeJsInstallerFile;

                    if (!Directory.Exists("./Temp"))
                    {
                        Directory.CreateDirectory("./Temp");
                    }

                    // Download installer
                    Logger.LogInfo("Downloading Node.js installer version " + nodeJsVersion);
                    using (WebClient webClient = new WebClient())
                    {
                        // DownloadFile blocks until the installer is fully written, replacing any
                        // earlier copy of the same name.
                        webClient.DownloadFile(nodeJsDownloadUrl, nodeJsDownloadFile);
                    }

                    this.InstallationStep = EInstallationStep.NodeJsInstall;

                    // Install Nodejs
                    Logger.LogInfo("Installing Node.js version " + nodeJsVersion);
                    ProcessStartInfo start = new ProcessStartInfo();
                    start.FileName = "msiexec";
                    // /quiet runs the installer without UI; msiexec writes its own detailed log to
                    // Temp, so little appears on stdout.
                    start.Arguments = "/i " + nodeJsDownloadFile + " /quiet /log Temp\\msiexec_nodejs.log";
                    start.RedirectStandardOutput = true;
                    start.UseShellExecute = false;

                    Process proc = new Process();
                    proc.StartInfo = start;
                    proc.Start();
                    proc.WaitForExit();

                    string? output;
                    while ((output = proc.StandardOutput.ReadLine()) != null)
                    {
                        Logger.LogInfo(output);
                    }

                    if (proc.ExitCode == 0)
                    {
                        Logger.LogInfo("Node.js version " + nodeJsVersion + " installed successfully.");
                    }
                    else
                    {
                        Logger.LogError(string.Format("Node.js version {0} installation exited with code {1}.", nodeJsVersion, proc.ExitCode));
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Returns 22.0 unless the host is Debian or Raspbian 10 or older, where it returns 18.0. A
        /// missing or non-numeric version also keeps 22.0.
        /// </summary>
        private static Version GetMinimumNodeJsVersion()
        {
            // Minimum Node.js version for Zigbee2MQTT
            var minNodeJsVersion = new Version(22, 0);

            // Nodejs newer than 18 is not available on Buster or older.
            if (!Utils.IsRunningOnWindows())
            {
                String? versionId = GetLinuxDebianVersionId();
                if (versionId != null)
                {
                    // We get minor version
                    // Removing it
                    if (versionId.Contains("."))
                    {
                        // Only the major part is compared; for example, "10.13" becomes "10",
                        // which is at most 10 and selects 18.0.
                        versionId = versionId.Substring(0, versionId.IndexOf("."));
                    }

                    if (int.TryParse(versionId, out int id))
                    {
                        if (id <= 10)
                        {
                            Logger.LogInfo($"Debian Buster or older OS version detected. Maximum Node.js version supported is 18.x");
                            minNodeJsVersion = new Version(18, 0);
                        }
                    }
                }
            }

            return minNodeJsVersion;
        }

        /// <summary>
        /// Reads KEY=value lines from os-release and strips double quotes. It returns VERSION_ID
        /// only when ID is debian or raspbian. For example, ID=ubuntu gives null even though
        /// VERSION_ID is set.
        /// </summary>
        private static String? GetLinuxDebianVersionId()
        {
            String? version = null;
            try
            {
                if (File.Exists("/etc/os-release"))
                {
                    String? idStr = null;
                    String? versionIdStr = null;
                    foreach (String line in File.ReadLines("/etc/os-release"))
                    {
                        if (line.StartsWith("VERSION_ID="))
                        {
                            versionIdStr = line.Split('=')[1].Trim('\"');
                        }
                        // A VERSION_ID line does not start with "ID=", so the two prefixes never
                        // match the same line.
                        if (line.StartsWith("ID="))
                        {
                            idStr = line.Split('=')[1].Trim('\"');
                        }
                    }

                    // Only for Debian, not Ubuntu
                    if ((idStr?.ToLower() == "debian") || (idStr?.ToLower() == "raspbian"))
                    {
                        version = versionIdStr;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return version;
        }

        /// <summary>
        /// Allows TCP traffic for node.exe so the Zigbee2MQTT front end can be reached; off Windows
        /// nothing is done.
        /// </summary>
        private void CreateFirewallRule()
        {
            try
            {
                if (Utils.IsRunningOnWindows())
                {
                    string nodePath = GetNodeJsWindowsPath() + "\\node.exe";

                    Logger.LogInfo($"Adding a Windows Firewall rule for Zigbee2MQTT Front-end");
                    WindowsFirewallUtility.AddRuleForTcp("Zigbee2MQTT", nodePath);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// On Linux it runs the Docker install script with sudo; on Windows it runs the batch
        /// script. Both get Z2M_VERSION as their argument and output is streamed to the log. The
        /// exit code is only logged.
        /// </summary>
        private void DownloadAndInstallZ2M()
        {
            try
            {
                this.InstallationStep = EInstallationStep.Z2MInstall;

                // Install Zigbee2MQTT
                Logger.LogInfo($"Installing Zigbee2MQTT " + Z2M_VERSION);
                ProcessStartInfo start = new ProcessStartInfo();
                if (!Utils.IsRunningOnWindows())
                {
                    ChangeLinuxFileAccessRights("./bin/ZigbeePlus/install_z2m_docker.sh", "755");

                    start.FileName = "/bin/bash";
                    start.Arguments = "-c \"sudo ./bin/ZigbeePlus/install_z2m_docker.sh " + Z2M_VERSION + "\"";
                }
                else
                {
                    // An absolute path wrapped in quotes lets cmd run the script even when the
                    // install path contains spaces.
                    string z2mInstallScript = System.IO.Path.GetFullPath("./bin/ZigbeePlus/install_z2m.bat");

                    start.FileName = "cmd.exe";
                    start.Arguments = "/C \"" + z2mInstallScript + "\" " + Z2M_VERSION;
                }
                start.RedirectStandardOutput = true;
                start.RedirectStandardError = true;
                start.UseShellExecute = false;
                Process proc = new Process();

                proc.OutputDataReceived += (s, e) =>
                {
                    if (!String.IsNullOrEmpty(e?.Data))
                        Logger.LogInfo("install_z2m: " + e.Data);
                };
                proc.ErrorDataReceived += (s, e) =>
                {
                    if (!String.IsNullOrEmpty(e?.Data))
                    {
                        // npm deprecation warnings and notices are demoted to debug; every other
                        // stderr line is logged as an error.
                        if (e.Data.StartsWith("npm WARN deprecated", StringComparison.CurrentCultureIgnoreCase) ||
                            (e.Data.StartsWith("npm notice", StringComparison.CurrentCultureIgnoreCase)))
                        {
                            Logger.LogDebug("install_z2m: " + e.Data);
                        }
                        else
                        {
                            Logger.LogError("install_z2m: " + e.Data);
                        }
                    }
                };

                proc.StartInfo = start;
                proc.Start();

                proc.BeginOutputReadLine();
                proc.BeginErrorReadLine();

                proc.WaitForExit();
                Logger.LogInfo($"Z2M installation script returned with exit code: {proc.ExitCode}");
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Runs the platform's cleanup script for installs under the old Data location and streams
        /// its output to the log.
        /// </summary>
        private void DeleteOldZ2MInstall()
        {
            try
            {
                this.InstallationStep = EInstallationStep.Z2MDeleteOldInstall;

                ProcessStartInfo start = new ProcessStartInfo();

                if (!Utils.IsRunningOnWindows())
                {
                    ChangeLinuxFileAccessRights("./bin/ZigbeePlus/delete_old_z2m.sh", "755");

                    start.FileName = "/bin/bash";
                    start.Arguments = "-c \"sudo ./bin/ZigbeePlus/delete_old_z2m.sh\"";
                }
                else
                {
                    string script = System.IO.Path.GetFullPath("./bin/ZigbeePlus/delete_old_z2m.bat");

                    start.FileName = "cmd.exe";
                    start.Arguments = "/C \"" + script + "\"";
                }

                start.RedirectStandardOutput = true;
                start.RedirectStandardError = true;
                start.UseShellExecute = false;

                Process proc = new Process();
                proc.OutputDataReceived += (s, e) =>
                {
                    if (!String.IsNullOrEmpty(e?.Data))
                        Logger.LogInfo("delete_old_z2m: " + e.Data);
                };
                proc.ErrorDataReceived += (s, e) =>
                {
                    if (!String.IsNullOrEmpty(e?.Data))
                        Logger.LogError("delete_old_z2m: " + e.Data);
                };
                proc.StartInfo = start;
                proc.Start();

                proc.BeginOutputReadLine();
                proc.BeginErrorReadLine();

                proc.WaitForExit();
                Logger.LogDebug($"Script to delete old Z2M install returned with exit code: {proc.ExitCode}");
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Linux only, and only when the old folder under bin exists; otherwise it returns without
        /// changing InstallationStep.
        /// </summary>
        private void DeleteNonDockerZ2MInstall()
        {
            try
            {
                if (Utils.IsRunningOnWindows())
                {
                    return;
                }

                if (!Directory.Exists(Z2M_INSTALL_DIR))
                {
                    return;
                }

                this.InstallationStep = EInstallationStep.Z2MDeleteOldInstall;

                // Delete non-Docker Zigbee2MQTT install
                Logger.LogInfo($"Deleting old Zigbee2MQTT install from ./bin/ZigbeePlus/zigbee2mqtt");
                ProcessStartInfo start = new ProcessStartInfo();

                start.FileName = "/bin/bash";
                start.Arguments = "-c \"sudo rm -rf ./bin/ZigbeePlus/zigbee2mqtt\"";

                start.RedirectStandardOutput = true;
                start.RedirectStandardError = true;
                start.UseShellExecute = false;

                Process proc = new Process();
                proc.OutputDataReceived += (s, e) =>
                {
                    if (!String.IsNullOrEmpty(e?.Data))
                        Logger.LogInfo(e.Data ?? "");
                };
                proc.ErrorDataReceived += (s, e) =>
                {
                    if (!String.IsNullOrEmpty(e?.Data))
                        Logger.LogError(e.Data ?? "");
                };
                proc.StartInfo = start;
                proc.Start();

                proc.BeginOutputReadLine();
                proc.BeginErrorReadLine();

                proc.WaitForExit();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Any exception, or empty output, counts as not running.
        /// </summary>
        private bool IsZ2MDockerContainerRunning()
        {
            try
            {
                // The Go template braces reach docker as written because RunDockerCommand starts
                // sudo directly, without a shell. Docker's name filter also matches names that
                // only contain the text.
                string cmd = "ps --format {{.Names}} --filter name=zigbee2mqtt";

                bool isZ2MContainerRunning = false;

                // Errors are logged at debug level because a missing container or daemon is an
                // expected answer here.
                string retVal = RunDockerCommand(cmd, true);
                if (!string.IsNullOrEmpty(retVal) && retVal.Contains(Z2M_DOCKER_CONTAINER_NAME))
                {
                    isZ2MContainerRunning = true;
                }

                return isZ2MContainerRunning;
            }
            catch (Exception ex)
            {
                Logger.LogError("Error checking if Docker container is running: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Starts "node index.js" through cmd.exe and returns the node child process rather than
        /// cmd, because node is the process that must be signalled and watched. Returns null if cmd
        /// exits without a node child or the start fails.
        /// </summary>
        private Process? StartZ2MWindows()
        {
            // Find the node subprocess
            Process? childProc = null;

            try
            {
                ProcessStartInfo start = new ProcessStartInfo();

                // Zigbee2MQTT config is in ./Data/ZigbeePlus/zigbee2mqtt/data
                // We override this so that we can keep the plugin's files where the plugin is located
                string z2mDataDir = Path.GetFullPath(Z2M_DATA_DIR);

                start.FileName = "cmd.exe";
                start.Arguments = "/C node index.js";
                // The data directory is overridden so configuration and logs live under Data while
                // the code stays under bin.
                start.EnvironmentVariables["ZIGBEE2MQTT_DATA"] = z2mDataDir;
                start.UseShellExecute = false;
                start.WorkingDirectory = Z2M_INSTALL_DIR;
                // cmd.exe is only a launcher; the loop below looks for the node process it spawns.
                Process cmdProc = Process.Start(start);

                // We need to wait for the cmd subprocess to start the node child process
                // If we don't do this it's possible for us to miss the node subprocess

                Logger.LogDebug("Looking for Node child process.");
                IEnumerable<Process> childProcesses;
                do
                {
                    if (Utils.IsRunningOnWindows())
                    {
                        // The child list is read again every 200 ms until node has spawned or
                        // cmd has exited, so a node that is still starting is not left running
                        // untracked beside the instance a retry would start.
                        childProcesses = GetChildWindowsProcesses(cmdProc);
                    }
                    else
                    {
                        // Start calls this method only on Windows, so the /proc branch is not
                        // reached from there.
                        childProcesses = GetChildLinuxProcesses(cmdProc);
                    }

                    foreach (Process subProc in childProcesses)
                    {
                        // ProcessName has no ".exe" extension, so the node child matches "node".
                        if (subProc.ProcessName == "node")
                        {
                            childProc = subProc;
                            break;
                        }
                    }
                }
                while (childProc == null && !cmdProc.WaitForExit(200));
            }
            catch (Exception ex)
            {
                Logger.LogError("Error starting Zigbee2MQTT: " + ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return childProc;
        }

        /// <summary>
        /// Builds and runs a detached, self-removing container with the front-end port published,
        /// the adapter device mapped when it is a local path, and the data directory mounted. It
        /// returns the host process of the container's main PID, or null if any step fails.
        /// </summary>
        private Process? StartZ2MDockerContainer()
        {
            Process? childProc = null;

            try
            {
                string serialPort = GetSerialPort();
                int frontEndPort = GetFrontendPort();

                // Zigbee2MQTT config is in ./Data/ZigbeePlus/zigbee2mqtt/data
                // We need to mount this directory where the plugin is runnin on the host
                // to the Zigbee2MQTT container so that it reads this directory
                string z2mDataDir = Path.GetFullPath(Z2M_DATA_DIR);

                // Base docker run comand
                string cmd = $"run -d --rm --security-opt=seccomp=unconfined --name {Z2M_DOCKER_CONTAINER_NAME} -p {frontEndPort}:{frontEndPort} ";

                // Serial port mapping for Linux
                if (IsLinuxSerialPort(serialPort))
                {
                    // Quotes and backslashes are stripped from the port so that it stays one
                    // quoted argument; for example, /dev/ttyUSB0 becomes --device="/dev/ttyUSB0".
                    cmd += "--device=\"" + serialPort.Replace("\"", "").Replace("\\", "") + "\" ";
                }

                // COnfiguration directory mapping
                cmd += "-v " + z2mDataDir + ":/app/data -v /run/udev:/run/udev:ro ghcr.io/koenkk/zigbee2mqtt:" + Z2M_VERSION;

                // A container still running under the fixed name, as after a start that failed
                // once docker run had succeeded, is stopped first, else the run fails on the name.
                if (IsZ2MDockerContainerRunning())
                {
                    // docker stop also removes the container because of --rm, so the run below can
                    // reuse the name.
                    StopZ2MDockerContainer();
                }

                // With -d, docker run prints only the new container id, followed by a newline.
                string containerId = RunDockerCommand(cmd);
                if (!string.IsNullOrEmpty(containerId))
                {
                    // The arguments reach docker without a shell, so the format is not quoted and
                    // the trailing newline of the container id is trimmed.
                    string pidCmd = "inspect -f {{.State.Pid}} " + containerId.Trim();

                    string pidStr = RunDockerCommand(pidCmd);
                    if (Int32.TryParse(pidStr, out int pid))
                    {
                        // GetProcessById throws if the PID has already gone. That lands in the
                        // catch below and leaves the result null, so Start schedules its retry.
                        childProc = Process.GetProcessById(pid);
                    }
                    else
                    {
                        Logger.LogError("Failed to parse PID (" + pidStr + ") for containerId " + containerId);
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.LogError("Error starting Zigbee2MQTT Docker container: " + ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return childProc;
        }

        /// <summary>
        /// Stops by the fixed container name.
        /// </summary>
        private void StopZ2MDockerContainer()
        {
            try
            {
                string cmd = "stop zigbee2mqtt";

                RunDockerCommand(cmd);
            }
            catch (Exception ex)
            {
                Logger.LogError("Error stopping Zigbee2MQTT Docker container: " + ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// docker images -q prints the ids of matching local images, so any non-blank output means
        /// the exact tag is present.
        /// </summary>
        private bool IsZ2MDockerImageInstalled(string version)
        {
            try
            {
                if (string.IsNullOrEmpty(version))
                {
                    return false;
                }

                string repo = "ghcr.io/koenkk/zigbee2mqtt:" + version;
                string cmd = $"images -q {repo}";

                return (!string.IsNullOrWhiteSpace(RunDockerCommand(cmd, true)));
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Runs "sudo docker" plus the given arguments and waits for it to finish. It returns all
        /// of stdout, or "" when docker printed nothing or could not be started. Stderr is only
        /// logged, at error level or, when asked, at debug level.
        /// </summary>
        private string RunDockerCommand(string command, bool logErrorAsDebug = false)
        {
            string commandOutput = "";
            try
            {
                var psi = new ProcessStartInfo
                {
                    FileName = "sudo",
                    Arguments = "docker " + command,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    UseShellExecute = false,
                    CreateNoWindow = true,
                };

                Logger.LogDebug($"Running command:");
                Logger.LogDebug(psi.Arguments);

                // Start the process
                using (Process process = new Process { StartInfo = psi })
                {
                    process.Start();

                    process.WaitForExit();

                    // Read the output and error streams
                    string output = process.StandardOutput.ReadToEnd();
                    // Stdout and stderr are read only after the process has exited, each to the
                    // end.
                    string error = process.StandardError.ReadToEnd();

                    if (!string.IsNullOrEmpty(output))
                    {
                        Logger.LogDebug("Command Output: " + output);
                        commandOutput = output;
                    }

                    if (!string.IsNullOrEmpty(error))
                    {
                        if (logErrorAsDebug)
                            Logger.LogDebug("Error Output: " + error);
                        else
                            Logger.LogError("Error Output: " + error);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError("Error running Docker command: " + ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return commandOutput;
        }


        /// <summary>
        /// Runs chmod through bash with sudo, logging stdout lines while it polls every 200 ms for
        /// exit. Stderr is read once at the end; failures are logged, not thrown.
        /// </summary>
        private static void ChangeLinuxFileAccessRights(string filePath, string accessRights)
        {
            try
            {
                Logger.LogInfo("Set file access rights for " + filePath + " to " + accessRights);

                string res;
                string chmodCommand = $"sudo chmod {accessRights} {filePath}";

                Process proc = new Process();
                proc.StartInfo.FileName = "/bin/bash";
                proc.StartInfo.Arguments = "-c \"" + chmodCommand + "\"";
                proc.StartInfo.RedirectStandardOutput = true;
                proc.StartInfo.RedirectStandardError = true;
                proc.StartInfo.UseShellExecute = false;
                proc.Start();

                do
                {
                    proc.WaitForExit(200);

                    // writes result to console. You can manipulate it.
                    while ((res = proc.StandardOutput.ReadLine()) != null)
                    {
                        Logger.LogInfo("chmod: " + res);
                    }
                }
                while (!proc.HasExited);

                res = proc.StandardError.ReadToEnd();

                if (!String.IsNullOrEmpty(res))
                {
                    Logger.LogInfo("chmod:" + res);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// The old archive is deleted first because ZipFile.CreateFromDirectory throws when the
        /// destination file already exists. The archive holds the whole Zigbee2MQTT data directory.
        /// </summary>
        public void ZipData(string destFilePath)
        {
            // Delete old zip file
            if (File.Exists(destFilePath))
            {
                File.Delete(destFilePath);
            }

            // Ensure output director exists
            string destPath = Path.GetDirectoryName(destFilePath);
            if (!string.IsNullOrEmpty(destPath))
            {
                Directory.CreateDirectory(destPath);
            }

            // Generate zip file
            System.IO.Compression.ZipFile.CreateFromDirectory(Z2M_DATA_DIR, destFilePath);
        }

        /// <summary>
        /// Asks WMI for processes whose parent PID matches. GetProcessById throws when a listed
        /// child has already exited, and that exception propagates to the caller.
        /// </summary>
        public static IEnumerable<Process> GetChildWindowsProcesses(Process process)
        {
            List<Process> children = new List<Process>();
            ManagementObjectSearcher mos = new ManagementObjectSearcher(
              $"Select * From Win32_Process Where ParentProcessID={process.Id}");

            foreach (ManagementObject mo in mos.Get())
            {
                children.Add(Process.GetProcessById(Convert.ToInt32(mo["ProcessID"])));
            }

            return children;
        }

        /// <summary>
        /// Scans the numeric /proc entries and compares each one's PPid line with the parent. For
        /// example, "PPid:\t1234" yields "1234". Processes that vanish or cannot be read are
        /// skipped.
        /// </summary>
        public static IEnumerable<Process> GetChildLinuxProcesses(Process process)
        {
            List<Process> children = new List<Process>();

            foreach (var procDir in Directory.GetDirectories("/proc"))
            {
                if (int.TryParse(Path.GetFileName(procDir), out var pid))
                {
                    try
                    {
                        // Get parent PID from /proc/[pid]/status
                        var parentPid = File.ReadAllLines(Path.Combine(procDir, "status"))
                                             .FirstOrDefault(l => l.StartsWith("PPid:"))?.Split(':')[1].Trim();

                        if (parentPid != null)
                        {
                            if (int.Parse(parentPid) == process.Id)
                            {
                                children.Add(Process.GetProcessById(pid));
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.LogDebug("Error: " + ex.Message);
                        continue; // Ignore processes that exit or are inaccessible
                    }
                }
            }

            return children;
        }

        /// <summary>
        /// Sends SIGINT through sudo kill, then polls every 200 ms for at most timeout/200 checks;
        /// for example, 20000 gives 100 checks. It returns 0 if the process exited and -1
        /// otherwise.
        /// </summary>
        private static int StopLinuxProcess(Process process, int timeout)
        {
            Logger.LogDebug("Sending Ctrl+C to Node process");

            ProcessStartInfo startInfo = new ProcessStartInfo("sudo", "kill -s SIGINT " + process.Id.ToString());
            startInfo.UseShellExecute = true;
            var killProc = Process.Start(startInfo);
            killProc?.WaitForExit();

            // Wait for Node process to exit
            int i;
            for (i = 0; (!process.HasExited) && (i < timeout / 200); i++)
            {
                Thread.Sleep(200);
            }

            if (process.HasExited)
            {
                Logger.LogDebug($"Process {process.ProcessName}:{process.Id} successfully exited.");
                return 0;
            }
            else
            {
                Logger.LogDebug($"Timed out ({timeout}s) waiting for process {process.ProcessName}:{process.Id} to exit");
                return -1;
            }
        }

        /// <summary>
        /// Sends Ctrl+C to every process on this console and waits up to timeout milliseconds for
        /// the given process. It returns 0 on exit, or -1 on timeout or when the event could not be
        /// sent; Stop then kills the process if it is still alive.
        /// </summary>
        private static int StopWindowsProcess(Process process, int timeout)
        {
            // We need to disable the Ctrl+C signal for the plugin
            // process itself.
            SetConsoleCtrlHandler(null, true);

            try
            {
                // Process group 0 targets all processes sharing the console, which includes node
                // started by cmd without a console of its own.
                if (GenerateConsoleCtrlEvent(CTRL_C_EVENT, 0) == false)
                {
                    Logger.LogDebug($"Failed sending Ctrl+C to Node process");
                    return -1;
                }

                Logger.LogDebug("Successfully sent Ctrl+C to Node process");

                // Wait for Node process to exit
                if (process.WaitForExit(timeout))
                {
                    Logger.LogDebug($"Process {process.ProcessName}:{process.Id} successfully exited.");

                    return 0;
                }
                else
                {
                    Logger.LogDebug($"Timed out ({timeout}s) waiting for process {process.ProcessName}:{process.Id} to exit");
                    return -1;
                }
            }
            finally
            {
                // Re-enable Ctrl+C handling.
                SetConsoleCtrlHandler(null, false);
            }
        }
    }
}
