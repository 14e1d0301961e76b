/*
 * Manages one ZWave JS UI instance for a network controller. CheckInstallation checks for the
 * Windows binary or the Docker image, installs it if it is absent or older, records the version in
 * the INI file and seeds a settings.json in a per-controller store directory. Start launches the
 * process or container and watches its Exited event, so an exit that no Stop preceded leads to a
 * delayed restart. Stop sends Ctrl+C or runs docker stop, then kills the process if it is still
 * alive. The serial port and security key accessors read and write that settings.json through a
 * cached JObject. Start refuses to run until CheckInstallation has set the installed flag.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using HSPI_ZWavePlus.Util;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Management;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus
{
    /// <summary>
    /// Each instance is bound to one network controller. The store directory, the Docker container
    /// name and the port pair all derive from that controller, so several instances can run side by
    /// side without sharing a store or a container.
    /// </summary>
    class ZWaveJsUi
    {
        /// <summary>
        /// This pinned version is compared against the version saved in the INI file. It is also
        /// the Docker image tag and the argument passed to both install scripts. Example: a saved
        /// "10.5.0" parses lower than "10.6.1", so CheckInstallation reinstalls.
        /// </summary>
        private const string ZWAVE_JS_UI_VERSION    = "10.6.1";
        /// <summary>
        /// On Windows, CheckInstallation deletes any binary left at this path. StoreDir still lives
        /// below this directory.
        /// </summary>
        public  const string ZWAVE_JS_UI_OLD_INSTALL_DIR = "./Data/ZWavePlus/zwave-js-ui";
        /// <summary>
        /// This directory holds the binary, the install scripts and StopWindowsProcess.exe. It is
        /// also the working directory of the Windows process.
        /// </summary>
        public  const string ZWAVE_JS_UI_INSTALL_DIR = "./bin/ZWavePlus";

        /// <summary>
        /// On Windows this is the binary's own process. Under Docker it is the host process whose
        /// PID docker inspect reports for the container. It is null until Start succeeds and again
        /// after Stop.
        /// </summary>
        private Process         _zJsUiProcess;
        /// <summary>
        /// Cached parse of settings.json. LoadSettings refreshes it; every getter and setter below
        /// works on this object.
        /// </summary>
        private JObject         _settings;
        /// <summary>
        /// Starts at DateTime.MinValue, so the first unforced LoadSettings always reads the file.
        /// </summary>
        private DateTime        _lastSettingsLoad;
        private bool            _isInstalled;
        /// <summary>
        /// Stop sets this and Start clears it. The exit handler reads it to tell a requested stop
        /// from an unexpected exit.
        /// </summary>
        private bool            _stopCalled;
        /// <summary>
        /// True only for the first network controller. That instance's Windows process shares this
        /// console, so Ctrl+C can be raised directly instead of through the helper executable.
        /// </summary>
        private bool            _shareConsoleWithParentProcess;
        /// <summary>
        /// On Windows this goes to the binary as the PORT variable. Under Docker it is mapped to
        /// container port 8091.
        /// </summary>
        private int             _uiPort;
        /// <summary>
        /// On Windows this becomes zwave.serverPort in the settings. Under Docker it is mapped to
        /// container port 3000.
        /// </summary>
        private int             _wsPort;
        private NetworkController _networkController;
        private EInterfaceConnectionType _ifaceConType;

        private Controller      _controller = Controller.GetInstance();
        /// <summary>
        /// One store per controller Id; for example, Id 2 gives store_2. It is passed as STORE_DIR
        /// on Windows and mounted at /usr/src/app/store in the container.
        /// </summary>
        public string StoreDir { get { return $"./Data/ZWavePlus/zwave-js-ui/store_{_networkController.Id}"; } }

        private string _settingsFile { get { return $"{StoreDir}/settings.json"; } }
        private string _dockerContainerName { get { return $"zwaveplus_{_networkController.Id}"; } }

        /// <summary>
        /// Returns the PID as text for display, or "Unknown" when no process is held.
        /// </summary>
        public string NodePid { get { return _zJsUiProcess?.Id.ToString() ?? "Unknown"; } }

        /// <summary>
        /// Stays false while starting or installing, even if the process is already alive. During
        /// Start's five-second wait it therefore reports not running.
        /// </summary>
        public bool IsRunning { get { return (_zJsUiProcess != null && !_zJsUiProcess.HasExited && !IsStarting && !IsInstalling); } }
        public bool IsStarting { get; private set; }
        public bool IsInstalling { get; private set; }

        /// <summary>
        /// Progress marker that CreateDefaultSettings and DownloadAndInstallZWaveJsUi advance. It
        /// returns to None when CheckInstallation finishes.
        /// </summary>
        public EInstallationStep InstallationStep { get; private set; }
        

        public enum EInstallationStep
        {
            None,
            ZWaveJsUiCheck,
            ZWaveJsUiInstall,
            ZWaveJsUiConfig
        }

        public ZWaveJsUi(NetworkController networkController, int uiPort, int wsPort)
        {
            _networkController = networkController;
            _uiPort = uiPort;
            _wsPort = wsPort;
            // If there is no first controller, the null-conditional gives null, the comparison is
            // false and this instance gets its own console window.
            _shareConsoleWithParentProcess = (_controller.FirstNetworkController?.Id == _networkController.Id);
            // Stored in the INI file as the enum's integer value under interface_connection_type.
            // A missing key reads as "0".
            _ifaceConType = (EInterfaceConnectionType)Convert.ToInt32(_networkController.GetIniSetting("interface_connection_type", "0"));

        }

        public EInterfaceConnectionType InterfaceConnectionType
        {
            get { return _ifaceConType; }
            set
            {
                // The INI file is written only when the value actually changes.
                if (value != _ifaceConType)
                {
                    _ifaceConType = value;
                    _networkController.SaveIniSetting("interface_connection_type", ((int)_ifaceConType).ToString());
                }
            }
        }



        /// <summary>
        /// Returns true only if the process is still alive five seconds after launch. It returns
        /// false when not installed, already running or already starting, and also when launch
        /// fails.
        /// </summary>
        public bool Start()
        {
            bool ret = false;
            try
            {
                // Cleared before the guards, so even a rejected call re-enables automatic restart
                // on an unexpected exit.
                _stopCalled = false;

                if (!_isInstalled)
                {
                    _networkController.LogWarning($"ZWave JS UI is not installed, ignoring start request.");
                    return ret;
                }

                if (IsRunning)
                {
                    _networkController.LogWarning($"ZWave JS UI is already running, ignoring start request.");
                    return ret;
                }

                if (IsStarting)
                {
                    _networkController.LogWarning($"ZWave JS UI is already starting, ignoring new start request.");
                    return ret;
                }

                // While this is set, IsRunning is false and a concurrent Start is rejected. The
                // finally block resets it on every path.
                IsStarting = true;

                // Removes any zwave-js-ui-win process left from the PID saved by an earlier run
                // before a new one is launched. This does nothing off Windows.
                CheckAndKillGhostProcess();

                _networkController.LogInfo($"Starting ZWave JS UI.");

                if (Utils.IsRunningOnWindows())
                {
                    _zJsUiProcess = StartZJsUiWindowsBinary();
                }
                else
                {
                    _zJsUiProcess = StartZJsUiDockerContainer();
                }

                // Fixed wait before judging success. A crash after this check is handled by the
                // Exited subscription below instead.
                Thread.Sleep(5000);

                if (_zJsUiProcess == null || _zJsUiProcess.HasExited)
                {
                    _networkController.LogWarning($"ZWave JS UI failed to start. Check the ZWave JS logs in {StoreDir}/logs for more information.");
                }
                else
                {
                    _networkController.LogInfo($"ZWave JS UI started successfully, monitoring process pid={_zJsUiProcess.Id}.");
                    // The PID is saved so CheckAndKillGhostProcess can find this process after the
                    // host itself restarts.
                    _networkController.SaveIniSetting($"latest_process_id", _zJsUiProcess.Id.ToString());

                    // Exited is raised only when EnableRaisingEvents is true. Without it,
                    // unexpected exits would never trigger a restart.
                    _zJsUiProcess.EnableRaisingEvents = true;
                    _zJsUiProcess.Exited += OnZJsUiProcessExited;

                    ret = true;
                }
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());

            }
            finally
            {
                IsStarting = false;
            }

            return ret;
        }

        /// <summary>
        /// Sets the stop flag first, so the Exited handler that the shutdown triggers does not
        /// schedule a restart.
        /// </summary>
        public void Stop()
        {
            try
            {
                _stopCalled = true;

                _networkController.LogInfo("Stopping ZWave JS UI.");

                if (Utils.IsRunningOnWindows())
                {
                    if (_zJsUiProcess != null && !_zJsUiProcess.HasExited)
                    {
                        // Allows 20 seconds for a graceful Ctrl+C shutdown before the Kill
                        // fallback below.
                        StopWindowsProcess(_zJsUiProcess, 20000, _shareConsoleWithParentProcess);
                    }
                }
                else
                {
                    StopZJsUiDockerContainer();
                }

                // Applies on both platforms: whatever is still alive after the graceful attempt is
                // killed.
                if (_zJsUiProcess != null && !_zJsUiProcess.HasExited)
                {
                    _networkController.LogDebug($"Killing node process {_zJsUiProcess.Id}");
                    _zJsUiProcess.Kill();
                }

                // Clearing the reference makes IsRunning false and NodePid "Unknown".
                _zJsUiProcess = null;
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Windows only. Reads latest_process_id, and 0 means none was recorded. A matching live
        /// process gets two seconds to stop gracefully, then is killed, followed by a two-second
        /// pause.
        /// </summary>
        public void CheckAndKillGhostProcess()
        {
            try
            {
                if (!Utils.IsRunningOnWindows())
                {
                    return;
                }

                int pid = Convert.ToInt32(_networkController.GetIniSetting("latest_process_id", "0"));

                if (pid == 0)
                {
                    return;
                }

                Process ghostProcess = null;
                string  processName  = "";
                try
                {
                    // GetProcessById throws when no process has this PID. The empty catch leaves
                    // ghostProcess null, so nothing further happens.
                    ghostProcess = Process.GetProcessById(pid);
                    if (ghostProcess != null)
                    {
                        processName = ghostProcess.ProcessName;
                    }
                }
                catch (Exception)
                {
                }

                // The name check means an unrelated process that has since received the same PID
                // is left alone. The name is GetBinaryName's Windows result without ".exe".
                if (ghostProcess != null &&
                    !ghostProcess.HasExited &&
                    processName == "zwave-js-ui-win")
                {
                    _networkController.LogInfo($"Z-Wave JS UI ghost process detected (pid={pid}), trying to stop it...");
                    StopWindowsProcess(ghostProcess, 2000, false);

                    if (!ghostProcess.HasExited)
                    {
                        _networkController.LogInfo($"Killing process {ghostProcess.Id}");
                        ghostProcess.Kill();
                        Thread.Sleep(2000);
                    }
                }
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Recursively removes the whole store, including settings.json and logs. A later
        /// CheckInstallation recreates the directory and the default settings.
        /// </summary>
        public void DeleteStore()
        {
            try
            {
                _networkController.LogInfo($"Deleting ZWave JS UI store ({StoreDir}).");

                if (Directory.Exists(StoreDir))
                {
                    Directory.Delete(StoreDir, true);
                }
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }

        #region Private Functions

        /// <summary>
        /// Runs on the thread that raises Exited and blocks it for ten seconds before calling
        /// Start. Start then subscribes this handler to the new process.
        /// </summary>
        private void OnZJsUiProcessExited(object sender, EventArgs e)
        {
            try
            {
                if (!_stopCalled)
                {
                    _networkController.LogWarning("ZWave JS UI has exited unexpectedly.");

                    try
                    {
                        // Reading ExitTime, ExitCode or StartTime can throw, so these debug lines
                        // sit in their own empty catch.
                        _networkController.LogDebug($"Exit time    : {_zJsUiProcess.ExitTime}");
                        _networkController.LogDebug($"Exit code    : {_zJsUiProcess.ExitCode}");
                        _networkController.LogDebug($"Elapsed time : {Math.Round((_zJsUiProcess.ExitTime - _zJsUiProcess.StartTime).TotalSeconds)} s");
                    }
                    catch (Exception)
                    {

                    }


                    _networkController.LogInfo("Waiting 10s before attempting to restart ZWave JS UI");
                    Thread.Sleep(10000);
                    // Checked again because Stop may have been called during the ten-second wait.
                    if (!_stopCalled)
                    {
                        Start();
                    }
                }
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Sequence: delete the legacy Windows binary, decide whether an install is needed, install
        /// and add the firewall rule if so, then record the version only on success. Finally it
        /// ensures the store directory and a settings file exist. IsInstalling stays true
        /// throughout, which makes the settings accessors skip the file.
        /// </summary>
        public void CheckInstallation()
        {
            try
            {
                InstallationStep = EInstallationStep.None;
                IsInstalling = true;

                InstallationStep = EInstallationStep.ZWaveJsUiCheck;

                if (Utils.IsRunningOnWindows() && File.Exists($"{ZWAVE_JS_UI_OLD_INSTALL_DIR}/{GetBinaryName()}"))
                {
                    _networkController.LogInfo($"Deleting old ZWave JS binary in {ZWAVE_JS_UI_OLD_INSTALL_DIR}");
                    File.Delete($"{ZWAVE_JS_UI_OLD_INSTALL_DIR}/{GetBinaryName()}");
                }
                

                bool zwaveJsUiInstallRequired = false;

                // The version is read through _controller's INI file rather than the network
                // controller's settings.
                string iniVersion = _controller.HS.GetINISetting("ZWAVE_JS_UI", "version", "", _controller.IniFile);

                // Presence means the binary file on Windows, or on Docker an image tagged with the
                // saved version. If present, an empty saved version or one lower than the pinned
                // version still forces an install. Example: saved "10.6.1" against pinned "10.6.1"
                // means no install.
                if ((Utils.IsRunningOnWindows() && File.Exists($"{ZWAVE_JS_UI_INSTALL_DIR}/{GetBinaryName()}")) ||
                    (!Utils.IsRunningOnWindows() && IsZJsUiDockerImageInstalled(iniVersion)))
                {
                    // A malformed saved version makes Version.Parse throw. The outer catch logs
                    // it, and _isInstalled keeps its previous value.
                    if (string.IsNullOrEmpty(iniVersion) ||
                        Version.Parse(ZWAVE_JS_UI_VERSION) > Version.Parse(iniVersion))
                    {
                        zwaveJsUiInstallRequired = true;
                    }
                }
                else
                {
                    zwaveJsUiInstallRequired = true;
                }

                if (zwaveJsUiInstallRequired)
                {
                    DownloadAndInstallZWaveJsUi();
                    CreateFirewallRule();

                    // Success is judged by presence after the script runs, checked against the
                    // pinned version, not by the script's exit code.
                    _isInstalled = Utils.IsRunningOnWindows() ? File.Exists($"{ZWAVE_JS_UI_INSTALL_DIR}/{GetBinaryName()}") : IsZJsUiDockerImageInstalled(ZWAVE_JS_UI_VERSION);
                }
                else
                {
                    _isInstalled = true;
                }


                if (_isInstalled)
                {
                    // Saved only when installed, so a failed install is retried on the next check.
                    _controller.HS.SaveINISetting("ZWAVE_JS_UI", "version", ZWAVE_JS_UI_VERSION, _controller.IniFile);
                }


                // Created whether or not installation succeeded. Default settings are written only
                // when no settings file exists, so existing settings survive.
                if (!Directory.Exists(StoreDir))
                {
                    Directory.CreateDirectory(StoreDir);
                }


                if (!File.Exists(_settingsFile))
                {
                    CreateDefaultSettings();
                }
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
            finally
            {
                IsInstalling = false;
                InstallationStep = EInstallationStep.None;
            }
        }

        /// <summary>
        /// Re-reads the file only when forced or when more than two seconds have passed since the
        /// last load. For example, calls at 0 s and 1.5 s read the file once. A missing file or a
        /// parse error leaves the previous cache, which may be null, in place.
        /// </summary>
        private void LoadSettings(bool forceLoad = false)
        {
            try
            {
                if (!File.Exists(_settingsFile))
                {
                    return;
                }

                if (forceLoad || (DateTime.Now.Subtract(_lastSettingsLoad) > TimeSpan.FromSeconds(2)))
                {
                    _networkController.LogTrace($"Loading ZWave JS UI settings from {_settingsFile}");

                    _settings = JObject.Parse(File.ReadAllText(_settingsFile));
                    _lastSettingsLoad = DateTime.Now;
                }
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Writes compact JSON, then forces a reload so the cache and the timestamp match what is
        /// on disk.
        /// </summary>
        private void SaveSettings()
        {
            try
            {
                _networkController.LogTrace($"Saving ZWave JS UI settings to {_settingsFile}");

                string settingData = _settings.ToString(Formatting.None);

                File.WriteAllText(_settingsFile, settingData);

                LoadSettings(true);
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Merges into any existing settings instead of replacing them. Only the keys below are
        /// overwritten, and other keys in the file are kept.
        /// </summary>
        private void CreateDefaultSettings()
        {
            try
            {
                InstallationStep = EInstallationStep.ZWaveJsUiConfig;

                LoadSettings(false);

                // The global temperature scale is read from settings.ini. A missing entry defaults
                // to "True", which means Fahrenheit.
                bool isFahrenheit = Convert.ToBoolean(_controller.HS.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini"));
                int serverPort    = Utils.IsRunningOnWindows() ? _wsPort : 3000;   // In docker mode inner port is always 3000 since we only use the 'server_enabled' ZUI option

                if (_settings == null)
                {
                    _settings = new JObject();
                }

                if (!_settings.ContainsKey("zwave"))
                {
                    _settings["zwave"] = new JObject();
                }

                _settings[   "zwave"]["serverPort"     ] = serverPort;
                _settings[   "zwave"]["serverEnabled"  ] = true;
                _settings[   "zwave"]["logEnabled"     ] = true;
                _settings[   "zwave"]["logToFile"      ] = true;

                // Replaces any existing scales array with a single temperature entry in the chosen
                // unit.
                JArray scales = new JArray();
                JObject scale = new JObject();
                scale[       "key"                     ] = "temperature";
                scale[       "sensor"                  ] = "temperature";
                scale[       "unit"                    ] = isFahrenheit ? "°F" : "°C";
                scale[       "label"                   ] = isFahrenheit ? "Fahrenheit" : "Celsius";
                scales.Add(  scale);
                _settings[   "zwave"]["scales"] = scales;

                if (!_settings.ContainsKey("mqtt"))
                {
                    _settings["mqtt"] = new JObject();
                }

                // MQTT is switched off, so only the WebSocket server enabled above is used.
                _settings[   "mqtt"]["disabled"     ] = true;

                if (!_settings.ContainsKey("gateway"))
                {
                    _settings["gateway"] = new JObject();
                }

                _settings[   "gateway"]["logEnabled"] = true;
                _settings[   "gateway"]["logToFile" ] = true;

                SaveSettings();
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Starts from the INI value. A Linux device path is returned as is, because the settings
        /// file holds /dev/zwave instead. Otherwise, and only when not installing, zwave.port from
        /// the settings overrides it; for example, "COM3" on Windows comes from the settings.
        /// </summary>
        public string GetSerialPort()
        {
            string serialPort = _networkController.GetIniSetting("serial_port", "");

            if (!IsLinuxSerialPort(serialPort) && !IsInstalling)
            {
                LoadSettings();

                if (_settings?.ContainsKey("zwave") ?? false)
                {
                    JObject zwaveSettings = (JObject)_settings["zwave"];

                    if (zwaveSettings.ContainsKey("port"))
                    {
                        serialPort = zwaveSettings.Value<string>("port");

                    }
                }
            }

            return serialPort;
        }

        /// <summary>
        /// A Linux device path is saved to the INI file, and /dev/zwave goes into the settings. Any
        /// other value is written to the settings only. While installing, the settings file is not
        /// touched.
        /// </summary>
        public void SetSerialPort(string port)
        {
            string portToWrite = port;
            if (IsLinuxSerialPort(port))
            {
                _networkController.SaveIniSetting("serial_port", port);
                // When port is /dev/ttyXXX then docker forward it to /dev/zwave which is the port we must write in ZJSU settings file (which is used in any case, also on Windows)
                portToWrite = "/dev/zwave";
            }
            if (!IsInstalling)
            {
                LoadSettings();

                if (!_settings.ContainsKey("zwave"))
                {
                    _settings["zwave"] = new JObject();
                }

                _settings[   "zwave" ]["port"] = portToWrite;

                SaveSettings();
            }
        }

        /// <summary>
        /// Always false on Windows. On other platforms, for example "/dev/ttyACM0" is true, while
        /// an empty string or "COM3" is false.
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
        /// Each ref argument keeps its incoming value unless its key group exists in the settings.
        /// Within a present group, a missing key yields "". While installing, nothing is read.
        /// </summary>
        public void GetSecurityKeys(ref string s2un, ref string s2au, ref string s2ac, ref string s0, ref string lrs2au, ref string lrs2ac)
        {
            if (!IsInstalling)
            {
                LoadSettings();

                if (_settings != null && _settings.ContainsKey("zwave"))
                {
                    if (((JObject)_settings["zwave"]).ContainsKey("securityKeys"))
                    {
                        JObject keys = (JObject)_settings["zwave"]["securityKeys"];

                        s2un = keys.ContainsKey("S2_Unauthenticated") ? keys.Value<string>("S2_Unauthenticated") : "";
                        s2au = keys.ContainsKey("S2_Authenticated"  ) ? keys.Value<string>("S2_Authenticated"  ) : "";
                        s2ac = keys.ContainsKey("S2_AccessControl"  ) ? keys.Value<string>("S2_AccessControl"  ) : "";
                        s0   = keys.ContainsKey("S0_Legacy"         ) ? keys.Value<string>("S0_Legacy"         ) : "";
                    }

                    if (((JObject)_settings["zwave"]).ContainsKey("securityKeysLongRange"))
                    {
                        JObject lrkeys = (JObject)_settings["zwave"]["securityKeysLongRange"];

                        lrs2au       = lrkeys.ContainsKey("S2_Authenticated"  ) ? lrkeys.Value<string>("S2_Authenticated"  ) : "";
                        lrs2ac       = lrkeys.ContainsKey("S2_AccessControl"  ) ? lrkeys.Value<string>("S2_AccessControl"  ) : "";
                    }
                }
            }
        }

        /// <summary>
        /// All six keys are overwritten, empty strings included. The key groups are created when
        /// absent. While installing, nothing is written.
        /// </summary>
        public void SetSecurityKeys(string s2un, string s2au, string s2ac, string s0, string lrs2au, string lrs2ac)
        {
            if (!IsInstalling)
            {
                LoadSettings();

                if (!_settings.ContainsKey("zwave"))
                {
                    _settings["zwave"] = new JObject();
                }

                if (!((JObject)_settings["zwave"]).ContainsKey("securityKeys"))
                {
                    _settings["zwave"]["securityKeys"] = new JObject();
                }

                _settings["zwave"]["securityKeys"]["S2_Unauthenticated" ] = s2un;
                _settings["zwave"]["securityKeys"]["S2_Authenticated"   ] = s2au;
                _settings["zwave"]["securityKeys"]["S2_AccessControl"   ] = s2ac;
                _settings["zwave"]["securityKeys"]["S0_Legacy"          ] = s0;

                if (!((JObject)_settings["zwave"]).ContainsKey("securityKeysLongRange"))
                {
                    _settings["zwave"]["securityKeysLongRange"] = new JObject();
                }

                _settings["zwave"]["securityKeysLongRange"]["S2_Authenticated"  ] = lrs2au;
                _settings["zwave"]["securityKeysLongRange"]["S2_AccessControl"  ] = lrs2ac;


                SaveSettings();
            }
        }

        /// <summary>
        /// True when GetSerialPort finds a non-empty port in either the INI file or the settings.
        /// </summary>
        public bool IsInterfaceSettingsSet()
        {
            return !string.IsNullOrEmpty(GetSerialPort());
        }

        /// <summary>
        /// Adds a rule for the binary's full path on Windows only; elsewhere this does nothing.
        /// </summary>
        private void CreateFirewallRule()
        {
            try
            {
                if (Utils.IsRunningOnWindows())
                {
                    _networkController.LogInfo($"Adding a Windows Firewall rule for ZWave JS UI");

                    WindowsFirewallUtility.AddRule("ZWave JS UI", Path.GetFullPath($"{ZWAVE_JS_UI_INSTALL_DIR}/{GetBinaryName()}"));

                }
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Runs the platform install script with the pinned version as its argument. On Linux the
        /// script is made executable, then run under sudo through bash; on Windows it runs through
        /// cmd /C. Script output is logged line by line, with stderr logged as errors. The exit
        /// code is only logged.
        /// </summary>
        private void DownloadAndInstallZWaveJsUi()
        {
            try
            {
                InstallationStep = EInstallationStep.ZWaveJsUiInstall;

                _networkController.LogInfo($"Installing ZWave JS UI {ZWAVE_JS_UI_VERSION}");

                ProcessStartInfo processStartInfo = new ProcessStartInfo();

                if (!Utils.IsRunningOnWindows())
                {
                    // Make sure that the script is executable
                    ChangeLinuxFileAccessRights($"{ZWAVE_JS_UI_INSTALL_DIR}/install_zwave_js_ui_docker.sh", "755");

                    processStartInfo.FileName  = "/bin/bash";
                    processStartInfo.Arguments = $"-c \"sudo {ZWAVE_JS_UI_INSTALL_DIR}/install_zwave_js_ui_docker.sh {ZWAVE_JS_UI_VERSION}\"";
                }
                else
                {
                    string batPath              = Path.GetFullPath($"{ZWAVE_JS_UI_INSTALL_DIR}/install_zwave_js_ui.bat");
                    processStartInfo.FileName   = "cmd.exe";
                    processStartInfo.Arguments  = $"/C \"{batPath}\" {ZWAVE_JS_UI_VERSION}";
                }

                processStartInfo.RedirectStandardOutput = true;
                processStartInfo.RedirectStandardError  = true;
                processStartInfo.UseShellExecute        = false;
                
                Process process                         = new Process();

                process.OutputDataReceived += (_, e) =>
                {
                    if (!string.IsNullOrEmpty(e?.Data))
                    {
                        _networkController.LogInfo($"install_zwave_js_ui: {e.Data}");
                    }
                };

                process.ErrorDataReceived += (_, e) =>
                {
                    if (!string.IsNullOrEmpty(e?.Data))
                    {
                        _networkController.LogError($"install_zwave_js_ui: {e.Data}");
                    }
                };

                process.StartInfo           = processStartInfo;
                process.Start();

                // Begin asynchronously reading the output and error streams
                process.BeginOutputReadLine();
                process.BeginErrorReadLine();

                // Waits with no timeout. With asynchronous readers attached, the parameterless
                // WaitForExit also waits for both redirected streams to close.
                process.WaitForExit();

                _networkController.LogInfo($"ZWave JS UI installation script returned with exit code: {process.ExitCode}");

            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }

        }

        /// <summary>
        /// Maps the runtime to a platform suffix: "win", "linux-arm64", "linux-armv7", or "linux"
        /// for anything else.
        /// </summary>
        private string GetSystemArchitecture()
        {
            if (Utils.IsRunningOnWindows())
            {
                return "win";
            }

            if (RuntimeInformation.ProcessArchitecture == Architecture.Arm64)
            {
                return "linux-arm64";
            }

            if (RuntimeInformation.ProcessArchitecture == Architecture.Arm)
            {
                return "linux-armv7";
            }

            return "linux";
        }

        /// <summary>
        /// On Windows the name without ".exe" is the process name CheckAndKillGhostProcess compares
        /// against.
        /// </summary>
        private string GetBinaryName()
        {
            if (Utils.IsRunningOnWindows())
            {
                return "zwave-js-ui-win.exe";
            }

            if (RuntimeInformation.ProcessArchitecture == Architecture.Arm64 ||
                RuntimeInformation.ProcessArchitecture == Architecture.Arm)
            {
                return "zwave-js-ui";
            }

            return "zwave-js-ui-linux";
        }


        private Process StartZJsUiWindowsBinary()
        {
            // Launches the Windows binary with the UI port and absolute store path in its
            // environment. Only the first controller's process gets no new window and so shares
            // this console. Any launch error is logged and null is returned, which Start treats as
            // failure.
            Process p = null;

            try
            {
                ProcessStartInfo zwaveProcessStartInfo = new ProcessStartInfo();
                string storeDir = Path.GetFullPath(StoreDir);

                zwaveProcessStartInfo.FileName = $"{ZWAVE_JS_UI_INSTALL_DIR}/{GetBinaryName()}";
                zwaveProcessStartInfo.EnvironmentVariables["PORT"] = _uiPort.ToString();
                zwaveProcessStartInfo.EnvironmentVariables["STORE_DIR"] = storeDir;
                zwaveProcessStartInfo.UseShellExecute = false;
                zwaveProcessStartInfo.CreateNoWindow = !_shareConsoleWithParentProcess;
                zwaveProcessStartInfo.WorkingDirectory = ZWAVE_JS_UI_INSTALL_DIR;

                p = Process.Start(zwaveProcessStartInfo);
            }
            catch (Exception ex)
            {
                _networkController.LogError($"Error starting ZWave JS UI Windows binary: {ex.Message}");
            }

            return p;
        }

        private bool IsZJUDockerContainerRunning()
        {
            // Lists running container names filtered by this instance's name. A non-empty output
            // that contains the name counts as running; an error counts as not running.
            try
            {
                // Each "{{{{" and "}}}}" in the interpolated string collapses to "{{" and "}}", so
                // docker receives the Go template '{{.Names}}'.
                string checkCommand = $"ps --format '{{{{.Names}}}}' --filter 'name={_dockerContainerName}'";

                string output = RunDockerCommand(checkCommand, true);

                return (!string.IsNullOrEmpty(output) && output.Contains(_dockerContainerName));
            }
            catch (Exception ex)
            {
                _networkController.LogError($"Error checking if Docker container is running: {ex.Message}");
                return false;
            }
        }

        // Returns a Process() object that reflects the running node zwave js ui
        private Process StartZJsUiDockerContainer()
        {
            // Returns null when docker run prints no container ID, when the PID cannot be parsed,
            // or on any exception.
            Process nodeProcess = null;

            try
            {

                string serialPort = GetSerialPort();
                string storeDir = Path.GetFullPath(StoreDir);
                // With -d, docker run prints the container ID. With --rm, the container is removed
                // when it stops, so each Start creates a new one under the same name. The port
                // mappings match container port 8091 and the serverPort of 3000 written by
                // CreateDefaultSettings.
                string runCommand = $"run -d --rm --security-opt=seccomp=unconfined --name {_dockerContainerName} -i -p {_uiPort}:8091 -p {_wsPort}:3000 ";
                if (IsLinuxSerialPort(serialPort))
                {
                    // The device is passed through only for a Linux device path, and it appears
                    // inside the container as /dev/zwave, the value SetSerialPort writes to the
                    // settings.
                    runCommand += $"--device={serialPort}:/dev/zwave ";
                }
                // Mounting the store makes the settings.json this class edits the one the
                // container uses.
                runCommand += $"-v {storeDir}:/usr/src/app/store zwavejs/zwave-js-ui:{ZWAVE_JS_UI_VERSION}";

                string containerId = RunDockerCommand(runCommand, false);

                if (!string.IsNullOrEmpty(containerId))
                {
                    // .State.Pid is the host PID of the container's main process. Wrapping it in a
                    // Process lets Start use HasExited and the Exited event.
                    string getPidCommand = $"inspect -f '{{{{.State.Pid}}}}' {containerId}";
                    string pidOutput     = RunDockerCommand(getPidCommand, false);

                    // int.TryParse accepts the trailing newline from docker's output, because its
                    // default style allows surrounding whitespace.
                    if (int.TryParse(pidOutput, out int containerPid))
                    {
                        nodeProcess = Process.GetProcessById(containerPid);
                    }
                    else
                    {
                        _networkController.LogError($"Failed to parse PID ({pidOutput}) for containerId {containerId}");
                    }
                }
            }
            catch (Exception ex)
            {
                _networkController.LogError($"Error starting ZWave JS UI Docker container: {ex.Message}");
            }

            return nodeProcess;
        }

        private void StopZJsUiDockerContainer()
        {
            try
            {
                // Stops the container by name; because it was run with --rm, Docker also removes
                // it.
                string stopCommand = $"stop {_dockerContainerName}";
                RunDockerCommand(stopCommand, false);
            }
            catch (Exception ex)
            {
                _networkController.LogError($"Error stopping ZWave JS UI Docker container: {ex.Message}");
            }
        }

        // Returns true if the docker image version matches 
        private bool IsZJsUiDockerImageInstalled(string version)
        {
            // An empty version returns false without running docker. Otherwise images -q prints an
            // image ID only when that tag exists locally, so any non-blank output means installed.
            try
            {
                if (string.IsNullOrEmpty(version))
                {
                    return false;
                }

                string imageName = $"zwavejs/zwave-js-ui:{version}";
                string command   = $"images -q {imageName}";

                return !string.IsNullOrWhiteSpace(RunDockerCommand(command, true));
            }
            catch (Exception)
            {
                return false;
            }
        }

        // Returns the standard output of the command
        private string RunDockerCommand(string command, bool logErrorAsDebug = false)
        {
            // Runs "sudo docker" with the given arguments and returns its raw stdout, or "" when
            // there is none or an exception occurs. When logErrorAsDebug is set, stderr is logged
            // at debug level instead of as an error, which suits probe commands.
            string output = "";

            try
            {
                ProcessStartInfo psi = new ProcessStartInfo
                {
                    FileName = "sudo",
                    Arguments = $"docker {command}",
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    UseShellExecute = false,
                    CreateNoWindow = true
                };

                _networkController.LogDebug("Running command:");
                _networkController.LogDebug(psi.Arguments);

                using (Process process = new Process { StartInfo = psi })
                {
                    process.Start();

                    // Read standard output and error
                    process.WaitForExit();

                    // Both streams are read to the end after exit. Output keeps its trailing
                    // newline, so callers use Contains, IsNullOrWhiteSpace or TryParse on it.
                    string standardOutput  = process.StandardOutput.ReadToEnd();
                    string standardError   = process.StandardError.ReadToEnd();


                    if (!string.IsNullOrEmpty(standardOutput))
                    {
                        _networkController.LogDebug("Command Output: " + standardOutput);
                        output = standardOutput;
                    }

                    if (!string.IsNullOrEmpty(standardError))
                    {
                        if (logErrorAsDebug)
                        {
                            _networkController.LogDebug("Error Output: " + standardError);
                        }
                        else
                        {
                            _networkController.LogError("Error Output: " + standardError);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _networkController.LogError("Error running Docker command: " + ex.Message);
            }

            return output;
        }


        private void ChangeLinuxFileAccessRights(string filePath, string accessRights)
        {
            try
            {
                // Runs chmod under sudo through bash -c and logs its output, with stderr logged as
                // errors.
                _networkController.LogInfo($"Set file access rights for {filePath} to {accessRights}");

                string command = $"sudo chmod {accessRights} {filePath}";

                Process process = new Process();
                process.OutputDataReceived     += (_, e) =>
                {
                    if (!string.IsNullOrEmpty(e?.Data))
                    {
                        _networkController.LogInfo($"chmod: {e.Data}");
                    }
                };

                process.ErrorDataReceived += (_, e) =>
                {
                    if (!string.IsNullOrEmpty(e?.Data))
                    {
                        _networkController.LogError($"chmod: {e.Data}");
                    }
                };

                process.StartInfo.FileName = "/bin/bash";
                process.StartInfo.Arguments = $"-c \"{command}\"";
                process.StartInfo.RedirectStandardOutput = true;
                process.StartInfo.RedirectStandardError  = true;
                process.StartInfo.UseShellExecute        = false;

                process.Start();

                // Begin asynchronously reading the output and error streams
                process.BeginOutputReadLine();
                process.BeginErrorReadLine();

                process.WaitForExit();
            }
            catch (Exception ex)
            {
                _networkController.LogError(ex.Message);
                _networkController.LogTrace(ex.ToString());
            }
        }



        /// <summary>
        /// Win32 console functions from kernel32. StopWindowsProcess uses GenerateConsoleCtrlEvent
        /// and SetConsoleCtrlHandler to deliver Ctrl+C.
        /// </summary>
        [DllImport("kernel32.dll")]
        static extern bool GenerateConsoleCtrlEvent(uint dwCtrlEvent, uint dwProcessGroupId);

        [DllImport("kernel32.dll", SetLastError = true)        ]
        private static extern bool AttachConsole(uint dwProcessId);

        [DllImport("kernel32.dll", ExactSpelling = true, SetLastError = true)]
        private static extern bool FreeConsole();

        /// <summary>
        /// Per Win32, passing a null handler with Add true makes the calling process ignore Ctrl+C;
        /// Add false restores default handling.
        /// </summary>
        [DllImport("kernel32.dll")]
        static extern bool SetConsoleCtrlHandler(ConsoleCtrlDelegate HandlerRoutine, bool Add);

        delegate bool ConsoleCtrlDelegate(uint CtrlType);

        /// <summary>
        /// The Win32 event code for Ctrl+C, passed to GenerateConsoleCtrlEvent.
        /// </summary>
        internal const int CTRL_C_EVENT = 0;


        /// <summary>
        /// Uses a WMI query on Win32_Process to find direct children by ParentProcessID.
        /// GetProcessById throws if a child exits between the query and the lookup.
        /// </summary>
        public static IEnumerable<Process> GetChildWindowsProcesses(Process process)
        {
            List<Process> processList = new List<Process>();
            ManagementObjectSearcher mos = new ManagementObjectSearcher(String.Format("Select * From Win32_Process Where ParentProcessID={0}", process.Id));
            foreach (ManagementObject mo in mos.Get())
            {
                processList.Add(Process.GetProcessById(Convert.ToInt32(mo["ProcessID"])));
            }

            return processList;
        }

        /// <summary>
        /// Scans the numeric /proc entries and reads each status file's PPid line. Entries that
        /// vanish or cannot be read are logged at debug level and skipped.
        /// </summary>
        public static IEnumerable<Process> GetChildLinuxProcesses(Process process)
        {
            List<Process> processList = new List<Process>();

            foreach (string dir in Directory.GetDirectories("/proc"))
            {
                int pid;
                if (int.TryParse(Path.GetFileName(dir), out pid))
                {
                    try
                    {
                        foreach (string line in File.ReadAllLines(Path.Combine(dir, "status")))
                        {
                            if (line.StartsWith("PPid:"))
                            {
                                // Skips the five characters of "PPid:" and parses the remainder. A
                                // non-matching parent stops reading that file.
                                if (int.Parse(line.Substring(5).Trim()) != process.Id)
                                    break;

                                processList.Add(Process.GetProcessById(pid));
                                break;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.LogDebug($"Error: {ex.Message}");
                    }
                }
            }

            return processList;
        }

        /// <summary>
        /// Sends SIGINT through sudo kill, then polls every 200 ms for timeout/200 rounds. For
        /// example, 20000 gives 100 polls, about 20 seconds. Returns 0 if the process exited and -1
        /// otherwise.
        /// </summary>
        private static int StopLinuxProcess(Process process, int timeout)
        {
            Logger.LogDebug($"Sending Ctrl+C to Node process");

            ProcessStartInfo psi = new ProcessStartInfo("sudo", $"kill -s SIGINT {process.Id.ToString()}");
            psi.UseShellExecute = true;
            Process.Start(psi)?.WaitForExit();

            int waitCount = 0;
            while (!process.HasExited && waitCount < timeout / 200)
            {
                Thread.Sleep(200);
                waitCount++;
            }

            if (process.HasExited)
            {
                Logger.LogDebug($"Process {process.Id} successfully exited.");
                return 0;
            }
            else
            {
                Logger.LogDebug($"Timed out ({timeout}s) waiting for process {process.Id} to exit");
                return -1;
            }
        }

        /// <summary>
        /// Asks the process to stop with Ctrl+C, then waits up to timeout milliseconds. Returns 0
        /// on exit and -1 on timeout or a failed send; the callers in Stop and
        /// CheckAndKillGhostProcess kill the process if it is still alive.
        /// </summary>
        private int StopWindowsProcess(Process process, int timeout, bool shareConsoleWithParentProcess)
        {
            try
            {
                if (shareConsoleWithParentProcess)
                {
                    // GenerateConsoleCtrlEvent with process group 0 reaches every process on this
                    // console, this one included. Ctrl+C is ignored here until the finally block
                    // restores it.
                    SetConsoleCtrlHandler(null, true);

                    if (!GenerateConsoleCtrlEvent(CTRL_C_EVENT, 0))
                    {
                        _networkController.LogDebug("Failed sending Ctrl+C to Node process");
                        return -1;
                    }
                    else
                    {
                        _networkController.LogDebug("Successfully sent Ctrl+C to Node process");
                    }
                }
                else
                {
                    //We don't share the console, this means a new console was created for ZWave JS UI
                    //but this cannot be attached (https://learn.microsoft.com/en-us/archive/blogs/tom_miller/windows-vkkeyscan-and-console-control-events).
                    //So we have to use another process (StopWindowsProcess.exe) in order to send the Ctrl+C event from the ZWave JS UI console
                    _networkController.LogDebug($"Starting StopWindowsProcess.exe process to send Ctrl+C to Node process {process.Id}");

                    // The helper executable receives the target PID and is waited on until it
                    // exits.
                    ProcessStartInfo psi = new ProcessStartInfo(Path.GetFullPath($"{ZWAVE_JS_UI_INSTALL_DIR}/StopWindowsProcess.exe"), process.Id.ToString());
                    psi.UseShellExecute = true;
                    Process.Start(psi)?.WaitForExit();
                }

                if (process.WaitForExit(timeout))
                {
                    _networkController.LogDebug($"Process {process.Id} successfully exited.");
                    return 0;
                }
                else
                {
                    _networkController.LogDebug($"Timed out ({timeout}ms) waiting for process {process.Id} to exit");
                    return -1;
                }
            }
            finally
            {
                // Default Ctrl+C handling is restored only on the path that disabled it, whether
                // that path returned normally or threw.
                if (shareConsoleWithParentProcess)
                {
                    SetConsoleCtrlHandler(null, false);
                }
            }
        }

        #endregion
    }
}
