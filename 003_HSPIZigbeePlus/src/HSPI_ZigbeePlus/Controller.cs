/*
 * Runs the plug-in's central coordinator for HomeSeer, holding settings read from and saved to an
 * INI file, starting an internal MQTT broker, a Zigbee2MQTT client and, optionally, a locally
 * installed Zigbee2MQTT server. Init loads settings, registers pages and then starts the broker,
 * client, polling and server on a background thread, in that order, while GetPluginstatus reports
 * progress. Client events keep two dictionaries of device and group mappings in step with the
 * bridge's definition lists and push value updates into them. HomeSeer control calls, polls,
 * renames and removals go the other way, resolving a HomeSeer ref through its extra data to a
 * mapping and sending an MQTT command. HS must be assigned before Init or any property setter
 * runs, because they all read or write the INI through it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Timers;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Logging;
using HomeSeer.PluginSdk.Systems;
using HSPI_ZigbeePlus.DeviceMappings;
using HSPI_ZigbeePlus.FeaturePages;
using HSPI_ZigbeePlus.Util;
using MQTTnet.Protocol;
using MqttBroker;
using Zigbee2MqttNet;
using Zigbee2MqttNet.Events;
using Zigbee2MqttNet.Models;
using Zigbee2MqttNet.Models.Devices;

namespace HSPI_ZigbeePlus
{
	internal class Controller
	{
		//static
		public const string PLUGIN_ID = "ZigbeePlus";
		public const string PLUGIN_NAME = "Zigbee Plus";
		public const string INI_SECTION_GENERAL = "GENERAL";
		public const string INI_SECTION_MQTT_BROKER = "MQTT_BROKER";
		public const string INI_SECTION_MQTT_CLIENT = "MQTT_CLIENT";
		public const string INI_SECTION_Z2M = "ZIGBEE2MQTT";

		/// <summary>
		/// Created lazily by GetInstance; the private constructor leaves it as the only instance.
		/// </summary>
		private static Controller s_objSingletonInstance = null;
		private static readonly object s_objLock = new object();

		public const string INI_KEY_MQTT_BROKER_IP_ADDRESS = "ip_address";
		public const string INI_KEY_MQTT_BROKER_PORT = "port";
		public const string INI_KEY_MQTT_BROKER_USERNAME = "username";
		public const string INI_KEY_MQTT_BROKER_PASSWORD = "password";
		public const string INI_KEY_MQTT_BROKER_EXTERNAL = "external";
		public const string INI_KEY_MQTT_BROKER_LOG_ENABLED = "log_enabled";
		public const string INI_KEY_MQTT_CLIENT_ID = "client_id";
		public const string INI_KEY_Z2M_EXTERNAL = "external";
		public const string INI_KEY_Z2M_IP_ADDRESS = "ip_address";
		public const string INI_KEY_Z2M_VERSION = "version";
		public const string INI_KEY_Z2M_BASE_TOPIC = "base_topic";
		public const string INI_KEY_Z2M_AUTH_TOKEN = "auth_token";
		public const string INI_KEY_DO_NOT_DELETE_HS_DEVICES = "do_not_delete_hs_devices";
		public const string INI_KEY_SET_BRIGHTNESS_FROM_RGB_COLOR = "set_brightness_from_rgb_color";
		public const string INI_KEY_COLOR_TEMPERATURE_UNIT = "color_temperature_unit";

		public const string PED_KEY_IEEE_ADDRESS = "ieee_address";
		public const string PED_KEY_GROUP_ID = "group_id";
		public const string PED_KEY_EXPOSE_PROPERTY = "property";
		public const string PED_KEY_EXPOSE_SUBPROPERTY = "subproperty";
		public const string PED_KEY_VERSION = "version";

		public const string MQTT_BROKER_STORAGE_FILE = "Data/ZigbeePlus/MqttBroker/RetainedMessages.json";

		/// <summary>
		/// Smallest non-zero polling interval in minutes; zero is also accepted and means polling
		/// is off.
		/// </summary>
		public const int POLLING_INTERVAL_MIN = 5;

		//members
		private System.Timers.Timer _pollTimer;
		/// <summary>
		/// Minutes between automatic polls of every mapped device; converted to milliseconds when
		/// the timer is armed.
		/// </summary>
		private int _pollInterval;

		private string _iniFile = "ZigbeePlus.ini";

		/// <summary>
		/// Keyed by page file name, which is also the page name HomeSeer passes back to
		/// PostBackProc.
		/// </summary>
		private Dictionary<string, AbstractFeaturePage> _featurePages = new Dictionary<string, AbstractFeaturePage>();
		/// <summary>
		/// Keyed by IEEE address; filled and pruned only by DeviceDefinitionListEventHandler.
		/// </summary>
		private Dictionary<string, DeviceMapping> _deviceMappings = new Dictionary<string, DeviceMapping>();
		/// <summary>
		/// Keyed by group id; filled and pruned only by GroupDefinitionListEventHandler.
		/// </summary>
		private Dictionary<string, GroupMapping> _groupMappings = new Dictionary<string, GroupMapping>();

		//events
		public class DeviceRemovedEventArgs : EventArgs
		{
			public string IeeeAddress { get; set; }
		}
		/// <summary>
		/// Raised after a device missing from a new definition list has had its mapping removed,
		/// carrying that device's IEEE address.
		/// </summary>
		public event EventHandler<DeviceRemovedEventArgs> DeviceRemovedEvent;

		//methods
		private Controller()
		{
		}

		//singleton accessor
		public static Controller GetInstance()
		{
			// Checks once without the lock for the usual already-created case, then again inside
			// it so two first callers cannot both construct an instance.
			if (s_objSingletonInstance == null)
			{
				lock (s_objLock)
				{
					if (s_objSingletonInstance == null)
					{
						s_objSingletonInstance = new Controller();
					}
				}
			}

			return s_objSingletonInstance;
		}

		//properties
		public JuiSettingsPages SettingsPages { get; protected set; }

		/// <summary>
		/// Must be set by the host before Init; Shutdown sets it back to null, after which the
		/// setters below would fail on their INI writes.
		/// </summary>
		public IHsController HS { get; set; }
		public Zigbee2MqttClient Zigbee2MqttClient { get; protected set; }
		public Z2MServer Zigbee2MqttServer { get; protected set; }
		public SimpleMqttBroker MqttBroker { get; protected set; }
		public Dictionary<string, DeviceMapping> DeviceMappings { get { return _deviceMappings; } }
		public Dictionary<string, GroupMapping> GroupMappings { get { return _groupMappings; } }

		public string IniFile { get { return _iniFile; } }

		/// <summary>
		/// True only while Init's background thread runs; GetPluginstatus uses it to report startup
		/// progress instead of connection state.
		/// </summary>
		private bool _initializing = false;

		public int PollInterval
		{
			get
			{
				return _pollInterval;
			}

			set
			{
				// Accepts 0 or any value of at least 5 minutes; for example 3 is rejected with a
				// warning and the old interval stays, while 0 is saved and stops the timer.
				if (value >= POLLING_INTERVAL_MIN || value == 0)
				{
					_pollInterval = value;
					HS.SaveINISetting(INI_SECTION_GENERAL, "poll_interval", _pollInterval.ToString(), IniFile);

					if (_pollTimer != null)
					{
						if (_pollInterval > 0)
						{
							// Minutes to milliseconds, so 30 becomes 1,800,000 ms; assigning
							// Interval and starting re-arms the one-shot timer with the new
							// period.
							_pollTimer.Interval = _pollInterval * 1000 * 60;
							_pollTimer.Start();
						}
						else
						{
							_pollTimer.Stop();
						}
					}
				}
				else
				{
					Logger.LogWarning($"Cannot set polling interval to {value} minutes, minimum is {POLLING_INTERVAL_MIN} minutes");
				}
			}
		}
		public string MqttBrokerIpAddress
		{
			get
			{
				return _mqttBrokerIpAddress;
			}

			set
			{
				// Like most setters here, the INI is written only when the value actually changes;
				// none of these setters restart the broker or client, so new values take effect on
				// the next Init.
				if (value != _mqttBrokerIpAddress)
				{
					_mqttBrokerIpAddress = value;
					HS.SaveINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_IP_ADDRESS, _mqttBrokerIpAddress, IniFile);
				}
			}
		}
		public int MqttBrokerPort
		{
			get
			{
				return _mqttBrokerPort;
			}

			set
			{
				// Unlike the other setters this one always writes the INI, which InitMqttBroker
				// relies on to persist a port it has just chosen.
				_mqttBrokerPort = value;
				HS.SaveINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_PORT, _mqttBrokerPort.ToString(), IniFile);
			}
		}
		public string MqttBrokerUsername
		{
			get
			{
				return _mqttBrokerUsername;
			}

			set
			{
				if (value != _mqttBrokerUsername)
				{
					_mqttBrokerUsername = value;
					HS.SaveINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_USERNAME, _mqttBrokerUsername, IniFile);
				}
			}
		}
		public string MqttBrokerPassword
		{
			get
			{
				return _mqttBrokerPassword;
			}

			set
			{
				if (value != _mqttBrokerPassword)
				{
					_mqttBrokerPassword = value;
					HS.SaveINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_PASSWORD, _mqttBrokerPassword, IniFile);
				}
			}
		}
		public bool MqttBrokerExternal
		{
			get
			{
				return _useExternalMqttBroker;
			}

			set
			{
				if (value != _useExternalMqttBroker)
				{
					_useExternalMqttBroker = value;
					HS.SaveINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_EXTERNAL, _useExternalMqttBroker.ToString(), IniFile);
				}
			}
		}
		public bool MqttBrokerLogEnabled
		{
			get
			{
				return _mqttBrokerLogEnabled;
			}

			set
			{
				if (value != _mqttBrokerLogEnabled)
				{
					_mqttBrokerLogEnabled = value;
					HS.SaveINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_LOG_ENABLED, _mqttBrokerLogEnabled.ToString(), IniFile);

					// Attaches or detaches the broker log handler immediately when a broker is
					// running; when none is running, InitMqttBroker attaches it at start if the
					// flag is set.
					if (this.MqttBroker?.Logger != null)
					{
						if (_mqttBrokerLogEnabled)
						{
							this.MqttBroker.Logger.LogMessagePublished += MqttBrokerLoggingEventHandler;
						}
						else
						{
							this.MqttBroker.Logger.LogMessagePublished -= MqttBrokerLoggingEventHandler;
						}
					}
				}
			}
		}
		public bool Zigbee2MqttExternal
		{
			get
			{
				return _useExternalZ2M;
			}

			set
			{
				if (value != _useExternalZ2M)
				{
					_useExternalZ2M = value;
					HS.SaveINISetting(INI_SECTION_Z2M, INI_KEY_Z2M_EXTERNAL, _useExternalZ2M.ToString(), IniFile);
				}
			}
		}
		public string Zigbee2MqttIpAddress
		{
			get
			{
				return _z2mIpAddress;
			}

			set
			{
				if (value != _z2mIpAddress)
				{
					_z2mIpAddress = value;
					HS.SaveINISetting(INI_SECTION_Z2M, INI_KEY_Z2M_IP_ADDRESS, _z2mIpAddress, IniFile);
				}
			}
		}
		public string Zigbee2MqttBaseTopic
		{
			get
			{
				return _z2mBaseTopic;
			}

			set
			{
				if (value != _z2mBaseTopic)
				{
					_z2mBaseTopic = value;
					HS.SaveINISetting(INI_SECTION_Z2M, INI_KEY_Z2M_BASE_TOPIC, _z2mBaseTopic, IniFile);
				}
			}
		}
		public string Zigbee2MqttAuthToken
		{
			get
			{
				return _z2mAuthToken;
			}

			set
			{
				if (value != _z2mAuthToken)
				{
					_z2mAuthToken = value;
					HS.SaveINISetting(INI_SECTION_Z2M, INI_KEY_Z2M_AUTH_TOKEN, _z2mAuthToken, IniFile);
				}
			}
		}
		public bool DoNotDeleteHsDevices
		{
			get
			{
				return _doNotDeleteHsDevices;
			}

			set
			{
				if (value != _doNotDeleteHsDevices)
				{
					_doNotDeleteHsDevices = value;
					HS.SaveINISetting(INI_SECTION_GENERAL, INI_KEY_DO_NOT_DELETE_HS_DEVICES, _doNotDeleteHsDevices.ToString(), IniFile);
				}
			}
		}

		private bool _doNotDeleteHsDevices;
		/// <summary>
		/// Defaults to true before Init, matching the default Init uses when the INI has no value.
		/// </summary>
		private bool _setBrightnessFromRgbColor = true;
		private EColorTemperatureUnit _colorTemperatureUnit;

		private bool _useExternalMqttBroker;
		private string _mqttBrokerIpAddress;
		private int _mqttBrokerPort;
		private string _mqttBrokerUsername;
		private string _mqttBrokerPassword;
		private bool _mqttBrokerLogEnabled;
		private string _mqttClientId;
		private bool _useExternalZ2M;
		private string _z2mIpAddress;
		private string _z2mBaseTopic;
		private string _z2mAuthToken;

		public bool SetBrightnessFromRgbColor
		{
			get
			{
				return _setBrightnessFromRgbColor;
			}

			set
			{
				if (value != _setBrightnessFromRgbColor)
				{
					_setBrightnessFromRgbColor = value;
					HS.SaveINISetting(INI_SECTION_GENERAL, INI_KEY_SET_BRIGHTNESS_FROM_RGB_COLOR, _setBrightnessFromRgbColor.ToString(), IniFile);
				}
			}
		}
		public EColorTemperatureUnit ColorTemperatureUnit
		{
			get
			{
				return _colorTemperatureUnit;
			}

			set
			{
				if (_colorTemperatureUnit != value)
				{
					_colorTemperatureUnit = value;
					HS.SaveINISetting(INI_SECTION_GENERAL, INI_KEY_COLOR_TEMPERATURE_UNIT, _colorTemperatureUnit.ToString(), IniFile);
				}
			}
		}

		/// <summary>
		/// Returns an empty string on success or the exception text if reading settings or
		/// registering pages throws; the network start-up runs on a separate thread and its
		/// failures are only logged.
		/// </summary>
		public string Init()
		{
			string sRet = "";

			try
			{
				Logger.Init();
				Logger.LogInfo($"{PLUGIN_ID} version {System.Reflection.Assembly.GetEntryAssembly().GetName().Version}");

				//https://docs.microsoft.com/en-gb/dotnet/framework/network-programming/tls
				System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;


				// Convert.ToInt32 throws on a non-numeric INI value; the outer catch then returns
				// the error and the background start-up thread is never created.
				_pollInterval = Convert.ToInt32(HS.GetINISetting(INI_SECTION_GENERAL, "poll_interval", 30.ToString(), IniFile));

				_mqttBrokerIpAddress = HS.GetINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_IP_ADDRESS, "127.0.0.1", IniFile);
				// 1883 is only the fallback; InitMqttBroker checks whether the key is actually
				// present and, if not, searches for a free port.
				_mqttBrokerPort = Convert.ToInt32(HS.GetINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_PORT, 1883.ToString(), IniFile));
				_mqttBrokerUsername = HS.GetINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_USERNAME, "", IniFile);
				_mqttBrokerPassword = HS.GetINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_PASSWORD, "", IniFile);
				_mqttBrokerLogEnabled = Convert.ToBoolean(HS.GetINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_LOG_ENABLED, false.ToString(), IniFile));
				_mqttClientId = HS.GetINISetting(INI_SECTION_MQTT_CLIENT, INI_KEY_MQTT_CLIENT_ID, "Zigbee2MqttNet", IniFile);
				_useExternalMqttBroker = Convert.ToBoolean(HS.GetINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_EXTERNAL, false.ToString(), IniFile));

				_useExternalZ2M = Convert.ToBoolean(HS.GetINISetting(INI_SECTION_Z2M, INI_KEY_Z2M_EXTERNAL, false.ToString(), IniFile));
				_z2mIpAddress = HS.GetINISetting(INI_SECTION_Z2M, INI_KEY_Z2M_IP_ADDRESS, "", IniFile);
				_z2mBaseTopic = HS.GetINISetting(INI_SECTION_Z2M, INI_KEY_Z2M_BASE_TOPIC, "zigbee2mqtt", IniFile);
				_z2mAuthToken = HS.GetINISetting(INI_SECTION_Z2M, INI_KEY_Z2M_AUTH_TOKEN, "", IniFile);
				_doNotDeleteHsDevices = Convert.ToBoolean(HS.GetINISetting(INI_SECTION_GENERAL, INI_KEY_DO_NOT_DELETE_HS_DEVICES, false.ToString(), IniFile));

				_setBrightnessFromRgbColor = Convert.ToBoolean(HS.GetINISetting(INI_SECTION_GENERAL, INI_KEY_SET_BRIGHTNESS_FROM_RGB_COLOR, true.ToString(), IniFile));
				// Enum.Parse throws for a name not in EColorTemperatureUnit, aborting Init the
				// same way as a bad number above.
				_colorTemperatureUnit = (EColorTemperatureUnit)Enum.Parse(typeof(EColorTemperatureUnit), HS.GetINISetting(INI_SECTION_GENERAL, INI_KEY_COLOR_TEMPERATURE_UNIT, EColorTemperatureUnit.Mired.ToString(), IniFile));

				// Must exist before the host asks for settings pages through GetJuiSettingsPages
				// or SaveJuiSettingsPage.
				SettingsPages = new JuiSettingsPages();

				//feature pages
				RegisterFeaturePage(new AddDevicePage(), true);
				RegisterFeaturePage(new ManageDevicesPage());

				// The back-end page is offered only when this plug-in runs its own Zigbee2MQTT
				// server.
				if (!_useExternalZ2M)
				{
					RegisterFeaturePage(new Z2MBackEndPage());
				}
				RegisterFeaturePage(new Z2MFrontEndPage());

				// Subscribes to configuration changes so HsEvent can mirror HomeSeer renames to
				// the bridge.
				HS.RegisterEventCB(HSEvent.CONFIG_CHANGE, PLUGIN_ID);

				// Start-up runs off the host's calling thread so Init returns while the server may
				// still be downloading or installing.
				new Thread(() =>
				{
					try
					{
						_initializing = true;

						// The broker must be running before InitClient, which, without an external
						// broker, connects only if the internal one reports IsRunning.
						if (!_useExternalMqttBroker)
						{
							InitMqttBroker();
						}

						// Polling starts only when a client was created, so the poll timer never
						// exists without a client behind it.
						if (InitClient())
						{
							StartPolling();
						}

						// The server starts last; the client is already subscribed and receives
						// its definition lists once it comes online.
						if (!_useExternalZ2M)
						{
							InitZ2M();
						}
					}
					catch (Exception ex)
					{
						Logger.LogError(ex.Message);
						Logger.LogDebug(ex.ToString());
					}
					finally
					{
						// Cleared in finally so the status page leaves the initializing state even
						// when a step throws.
						_initializing = false;
					}
				}).Start();

				Logger.LogDebug("Initialized");
			}
			catch (Exception ex)
			{
				sRet = ex.ToString();
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}

			return sRet;
		}

		public void Shutdown()
		{
			try
			{
				Logger.LogInfo("Shutting Down plug-in");

				// Polling stops first so no timer tick sends through a client that is being
				// stopped; the broker stops last because the client is connected to it.
				StopPolling();
				ShutZ2M();
				ShutClient();
				ShutMqttBroker();

				_featurePages.Clear();

				Logger.Shut();
				// After this the controller cannot read or write settings until the host assigns
				// HS again.
				HS = null;
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}
		}

		private void RegisterFeaturePage(AbstractFeaturePage page, bool isDeviceIncPage = false)
		{
			// A page whose file name is already registered is ignored, so HomeSeer never receives
			// a duplicate registration.
			if (!_featurePages.ContainsKey(page.FileName))
			{
				if (isDeviceIncPage)
				{
					HS.RegisterDeviceIncPage(PLUGIN_ID, page.FileName, page.Title);
				}
				else
				{
					HS.RegisterFeaturePage(PLUGIN_ID, page.FileName, page.Title);
				}

				_featurePages.Add(page.FileName, page);
			}
		}

		public SettingsCollection GetJuiSettingsPages()
		{
			return SettingsPages.GetPages();
		}

		public bool SaveJuiSettingsPage(Page pageDelta)
		{
			return SettingsPages.SavePage(pageDelta);
		}

		/// <summary>
		/// Checks in priority order: start-up progress, then broker connection, then bridge
		/// availability; a null client counts as disconnected.
		/// </summary>
		public PluginStatus GetPluginstatus()
		{
			if (_initializing)
			{
				if (Zigbee2MqttServer?.IsInstalling ?? false)
				{
					// Each installation step of the local server maps to its own message; a step
					// not listed falls through to the generic "Initializing..." message.
					switch (Zigbee2MqttServer.InstallationStep)
					{
						case Z2MServer.EInstallationStep.NodeJsCheck: 
							return PluginStatus.Info("Checking Node.js install...");
						case Z2MServer.EInstallationStep.NodeJsDownload:
							return PluginStatus.Info("Downloading Node.js...");
						case Z2MServer.EInstallationStep.NodeJsInstall:
							return PluginStatus.Info("Installing Node.js...");
						case Z2MServer.EInstallationStep.Z2MCheck:
							return PluginStatus.Info("Checking Zigbee2MQTT install...");
						case Z2MServer.EInstallationStep.Z2MInstall:
							return PluginStatus.Info("Installing Zigbee2MQTT...");
						case Z2MServer.EInstallationStep.Z2MConfig:
							return PluginStatus.Info("Configuring Zigbee2MQTT...");
						case Z2MServer.EInstallationStep.Z2MDeleteOldInstall:
							return PluginStatus.Info("Deleting Zigbee2MQTT old install...");
					}
				}
				else if (Zigbee2MqttServer?.IsStarting ?? false)
				{
					return PluginStatus.Info("Starting Zigbee2MQTT...");
				}

				return PluginStatus.Info("Initializing...");
			}
			else if (!(Zigbee2MqttClient?.IsConnected ?? false))
			{
				return PluginStatus.Info($"{PLUGIN_NAME} Plugin is not connected to any MQTT broker.");
			}
			else if (!(Zigbee2MqttClient?.IsBridgeOnline ?? false))
			{
				// Reached only with a connected client whose bridge does not report itself online.
				return PluginStatus.Info($"Zigbee2MQTT server is offline.");
			}

			return PluginStatus.Ok();
		}

		/// <summary>
		/// Returns true only if a broker object was created and started; a port of zero or below
		/// skips the broker entirely.
		/// </summary>
		public bool InitMqttBroker()
		{
			bool bRet = false;

			try
			{
				// Checks the raw INI entry rather than _mqttBrokerPort, because Init has already
				// filled that field with 1883 when the key is absent.
				if (string.IsNullOrEmpty(HS.GetINISetting(INI_SECTION_MQTT_BROKER, INI_KEY_MQTT_BROKER_PORT, "", IniFile)))
				{
					int freePort = Utils.GetFirstFreePort(1883, 1893);
					// GetFirstFreePort returns 0 when every port from 1883 to 1893 is taken; the
					// broker then tries 1883 anyway and the user is told to change it.
					if (freePort == 0)
					{
						Logger.LogWarning("Cannot find a free port between 1883 and 1893 for the MQTT broker. You will need to set the port from the Settings page.");
						freePort = 1883;
					}
					// Assigning through the property saves the chosen port, so the search happens
					// only on the first run.
					MqttBrokerPort = freePort;
				}

				if (_mqttBrokerPort > 0)
				{
					Logger.LogInfo($"Starting internal MQTT broker on port {_mqttBrokerPort}");
					this.MqttBroker = new SimpleMqttBroker(_mqttBrokerPort, MQTT_BROKER_STORAGE_FILE, _mqttBrokerUsername, _mqttBrokerPassword);
					// Attached before Start so that start-up messages from the broker are also
					// logged when logging is enabled.
					if (_mqttBrokerLogEnabled)
					{
						this.MqttBroker.Logger.LogMessagePublished += MqttBrokerLoggingEventHandler;
					}
					this.MqttBroker.Start();

					bRet = true;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}

			return bRet;
		}

		public bool ShutMqttBroker()
		{
			bool bRet = false;

			try
			{
				if (this.MqttBroker != null)
				{
					Logger.LogInfo("Stopping MQTT Broker");
					this.MqttBroker.Stop();
					this.MqttBroker = null;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}

			return bRet;
		}

		/// <summary>
		/// Creates and starts the client only when there is somewhere to connect, an external
		/// broker with a non-empty address or a running internal broker, and returns whether it
		/// did.
		/// </summary>
		public bool InitClient()
		{
			bool bRet = false;

			try
			{
				if ((_useExternalMqttBroker && !string.IsNullOrEmpty(_mqttBrokerIpAddress)) || (!_useExternalMqttBroker && (this.MqttBroker?.IsRunning ?? false)))
				{
					Logger.LogInfo($"Starting Zigbee2MQTT client for broker running on {_mqttBrokerIpAddress}:{_mqttBrokerPort}");
					// The internal broker is also reached through the configured IP address and
					// port, so they must point at this machine when the broker is internal.
					Zigbee2MqttClient = new Zigbee2MqttClient(_mqttBrokerIpAddress, _mqttBrokerPort, _mqttBrokerUsername, _mqttBrokerPassword, _mqttClientId, _z2mBaseTopic);

					// All handlers are attached before Start so the first retained definition
					// lists from the bridge are not missed; ShutClient detaches the same seven.
					Zigbee2MqttClient.DeviceUpdateEvent += DeviceUpdateEventHandler;
					Zigbee2MqttClient.DeviceDefinitionListEvent += DeviceDefinitionListEventHandler;
					Zigbee2MqttClient.GroupDefinitionListEvent += GroupDefinitionListEventHandler;
					Zigbee2MqttClient.ServerLoggingEvent += ServerLoggingEventHandler;
					Zigbee2MqttClient.ClientLoggingEvent += ClientLoggingEventHandler;
					Zigbee2MqttClient.SceneRecallEvent += SceneRecallEventHandler;
					Zigbee2MqttClient.DeviceAvailabilityEvent += DeviceAvailabilityEventHandler;

					Zigbee2MqttClient.Start();

					bRet = true;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}

			return bRet;
		}

		public bool ShutClient()
		{
			bool bRet = false;

			try
			{
				if (Zigbee2MqttClient != null)
				{
					Logger.LogInfo($"Stopping Zigbee2MQTT client");
					Zigbee2MqttClient.DeviceUpdateEvent -= DeviceUpdateEventHandler;
					Zigbee2MqttClient.DeviceDefinitionListEvent -= DeviceDefinitionListEventHandler;
					Zigbee2MqttClient.GroupDefinitionListEvent -= GroupDefinitionListEventHandler;
					Zigbee2MqttClient.ServerLoggingEvent -= ServerLoggingEventHandler;
					Zigbee2MqttClient.ClientLoggingEvent -= ClientLoggingEventHandler;
					Zigbee2MqttClient.SceneRecallEvent -= SceneRecallEventHandler;
					Zigbee2MqttClient.DeviceAvailabilityEvent -= DeviceAvailabilityEventHandler;

					Zigbee2MqttClient.Stop();
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}

			return bRet;
		}

		/// <summary>
		/// CheckInstallation runs before Start, and while it runs GetPluginstatus reports its
		/// InstallationStep; returns true only if both calls complete without throwing.
		/// </summary>
		public bool InitZ2M()
		{
			bool bRet = false;

			try
			{
				Zigbee2MqttServer = new Z2MServer();
				Zigbee2MqttServer.CheckInstallation();
				Zigbee2MqttServer.Start();
				bRet = true;
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}

			return bRet;
		}

		public bool ShutZ2M()
		{
			bool bRet = false;

			try
			{
				if (Zigbee2MqttServer != null)
				{
					Zigbee2MqttServer.Stop();
					Zigbee2MqttServer = null;
					bRet = true;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}

			return bRet;
		}

		/// <summary>
		/// Updates arrive keyed by friendly name while the dictionary is keyed by IEEE address, so
		/// the mapping is found by a linear search; the first match wins.
		/// </summary>
		private void DeviceUpdateEventHandler(object sender, DeviceUpdateEventArgs e)
		{
			try
			{
				if (!string.IsNullOrEmpty(e.DeviceFriendlyName) && e.Values != null)
				{
					DeviceMapping dm = _deviceMappings.Values.FirstOrDefault(m => m.FriendlyName == e.DeviceFriendlyName);
					if (dm != null)
					{
						dm.UpdateFeatureValues(e.Values);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// Ignores events with no friendly name or empty state; the state string is passed through
		/// to the mapping unchanged.
		/// </summary>
		private void DeviceAvailabilityEventHandler(object sender, DeviceAvailabilityEventArgs e)
		{
			try
			{
				if (!string.IsNullOrEmpty(e.DeviceFriendlyName) && !string.IsNullOrEmpty(e.State))
				{
					DeviceMapping dm = _deviceMappings.Values.FirstOrDefault(m => m.FriendlyName == e.DeviceFriendlyName);
					if (dm != null)
					{
						dm.UpdateAvailability(e.State);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		private void SceneRecallEventHandler(object sender, SceneRecallEventArgs e)
		{
			try
			{
				if (!string.IsNullOrEmpty(e.FriendlyName))
				{
					DeviceMapping dm = _deviceMappings.Values.FirstOrDefault(m => m.FriendlyName == e.FriendlyName || m.IeeeAddress == e.FriendlyName);
					// Scene recalls are tried against devices first (by friendly name or IEEE
					// address, which the plugin's own commands use), then groups by friendly name.
					if (dm != null)
					{
						dm.UpdateScenesFeature(e.SceneId);
					}
					else
					{
						GroupMapping gm = _groupMappings.Values.FirstOrDefault(m => m.FriendlyName == e.FriendlyName);
						if (gm != null)
						{
							gm.UpdateScenesFeature(e.SceneId);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// Treats each list as the complete set of devices: entries are added or refreshed, then
		/// any mapped address absent from the list is removed.
		/// </summary>
		private void DeviceDefinitionListEventHandler(object sender, DeviceDefinitionListEventArgs e)
		{
			try
			{
				if (e.Devices != null)
				{
					//find new devices
					foreach (Device device in e.Devices)
					{
						// Per-device try so one failing device does not stop the rest of the list
						// from being processed.
						try
						{
							// The coordinator is never mapped, so it never appears in the removal
							// pass either.
							if (device.Type != "Coordinator")
							{
								// Unsupported devices are still mapped from whatever definition
								// they have; only a missing definition causes a skip.
								if (!device.Supported)
								{
									Logger.LogDebug("Device " + device.Manufacturer + " " + device.ModelId + " (" + device.FriendlyName + ") is not supported, not all features may be discovered.");
								}

								// A skipped device keeps any mapping it already had, because the
								// removal pass below checks presence in the list, not whether a
								// definition came with it.
								if (device.Definition == null)
								{
									Logger.LogWarning("Device " + device.Manufacturer + " " + device.ModelId + " (" + device.FriendlyName + ") has no definition, ignoring.");
									continue;
								}

								if (!_deviceMappings.ContainsKey(device.IeeeAddress))
								{
									//add new device
									DeviceMapping dm = new DeviceMapping(device);
									_deviceMappings.Add(device.IeeeAddress, dm);
								}
								else
								{
									_deviceMappings[device.IeeeAddress].UpdateZigbeeDevice(device);
								}
							}
						}
						catch (Exception ex)
						{
							Logger.LogError(ex.Message);
							Logger.LogDebug(ex.ToString());
						}
					}

					//find removed devices
					foreach (string ieeeAddress in _deviceMappings.Keys.ToList())
					{
						// Keys are copied with ToList above because entries are removed from the
						// dictionary inside this loop.
						Device device = e.Devices.Find(dev => dev.IeeeAddress == ieeeAddress);
						if (device == null)
						{
							Logger.LogInfo(_deviceMappings[ieeeAddress].Name + " has been removed from the Zigbee network.");
							// The HomeSeer devices are kept when DoNotDeleteHsDevices is set, but
							// the mapping itself is always dropped.
							if (!_doNotDeleteHsDevices)
							{
								_deviceMappings[ieeeAddress].DeleteHsDevices();
							}
							_deviceMappings.Remove(ieeeAddress);

							DeviceRemovedEvent?.Invoke(this, new DeviceRemovedEventArgs { IeeeAddress = ieeeAddress });
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// Mirrors the device reconciliation for groups: add or refresh each listed group, then
		/// drop mappings whose id is no longer listed.
		/// </summary>
		private void GroupDefinitionListEventHandler(object sender, GroupDefinitionListEventArgs e)
		{
			try
			{
				if (e.Groups != null)
				{
					//find new groups
					foreach (Group group in e.Groups)
					{
						try
						{
							if (!_groupMappings.ContainsKey(group.Id))
							{
								//add new group
								GroupMapping gm = new GroupMapping(group);
								_groupMappings.Add(group.Id, gm);
							}
							else
							{
								_groupMappings[group.Id].UpdateZigbeeGroup(group);
							}
						}
						catch (Exception ex)
						{
							Logger.LogError(ex.Message);
							Logger.LogDebug(ex.ToString());
						}
					}

					//find removed groups
					foreach (string id in _groupMappings.Keys.ToList())
					{
						Group group = e.Groups.Find(g => g.Id == id);
						if (group == null)
						{
							Logger.LogInfo("Group " + _groupMappings[id].FriendlyName + " has been removed.");
							// Group HomeSeer devices are deleted whenever a group disappears; the
							// DoNotDeleteHsDevices setting is not consulted here.
							_groupMappings[id].DeleteHsDevices();
							_groupMappings.Remove(id);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// Forwards bridge log entries to the plug-in log at matching levels, with a null entry or
		/// a level outside the four cases producing no output.
		/// </summary>
		private void ServerLoggingEventHandler(object sender, ServerLoggingEventArgs e)
		{
			try
			{
				ELogLevel? level = e?.LogEntry?.Level;

				string message = "Z2M Server: " + e?.LogEntry?.Message;

				// Publish traces are demoted to Debug whatever their reported level; for example
				// an Info entry "MQTT publish: ..." is logged only at Debug.
				if ((e?.LogEntry?.Message?.StartsWith("MQTT publish") ?? false) ||
					(e?.LogEntry?.Message?.StartsWith("z2m:mqtt: MQTT publish") ?? false))
				{
					level = ELogLevel.Debug;
				}

				switch (level)
				{
					case ELogLevel.Debug:
						Logger.LogDebug(message);
						break;
					case ELogLevel.Info:
						Logger.LogInfo(message);
						break;
					case ELogLevel.Warn:
						Logger.LogWarning(message);
						break;
					case ELogLevel.Error:
						Logger.LogError(message);
						break;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// Forwards the client library's own log messages with the same level mapping as the server
		/// handler.
		/// </summary>
		private void ClientLoggingEventHandler(object sender, ClientLoggingEventArgs e)
		{
			try
			{
				string message = "Z2M Client: " + e?.Message;
				switch (e.Level)
				{
					case ELogLevel.Debug:
						Logger.LogDebug(message);
						break;
					case ELogLevel.Info:
						Logger.LogInfo(message);
						break;
					case ELogLevel.Warn:
						Logger.LogWarning(message);
						break;
					case ELogLevel.Error:
						Logger.LogError(message);
						break;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// Only attached while MqttBrokerLogEnabled is true; turns broker log messages into plug-in
		/// log entries.
		/// </summary>
		private void MqttBrokerLoggingEventHandler(object sender, MQTTnet.Diagnostics.Logger.MqttNetLogMessagePublishedEventArgs e)
		{
			try
			{
				if (e?.LogMessage != null)
				{
					string message = "MQTT Broker: " + e.LogMessage.Message;
					// The exception text is appended on a new line so the stack trace stays in the
					// same log entry as the message.
					if (e.LogMessage.Exception != null)
					{
						message += Environment.NewLine + e.LogMessage.Exception?.ToString();
					}

					// Verbose maps to Debug; any other broker level is not logged.
					switch (e.LogMessage.Level)
					{
						case MQTTnet.Diagnostics.Logger.MqttNetLogLevel.Verbose:
							Logger.LogDebug(message);
							break;
						case MQTTnet.Diagnostics.Logger.MqttNetLogLevel.Info:
							Logger.LogInfo(message);
							break;
						case MQTTnet.Diagnostics.Logger.MqttNetLogLevel.Warning:
							Logger.LogWarning(message);
							break;
						case MQTTnet.Diagnostics.Logger.MqttNetLogLevel.Error:
							Logger.LogError(message);
							break;
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}

		/// <summary>
		/// Creates the one-shot timer on first use; by default it fires after 10 ms so devices are
		/// read right after the client starts.
		/// </summary>
		public void StartPolling(bool pollRightNow = true)
		{
			if (_pollTimer == null)
			{
				_pollTimer = new System.Timers.Timer();
				// AutoReset is off so a tick never overlaps a slow previous poll; OnPollTimerEvent
				// re-arms the timer itself.
				_pollTimer.AutoReset = false;
				_pollTimer.Elapsed += OnPollTimerEvent;
			}

			if (pollRightNow)
			{
				PollInXMs(10);
			}
			else if (_pollInterval > 0)
			{
				// With pollRightNow false and an interval of 0 nothing is armed and no poll
				// happens until PollInterval is set.
				_pollTimer.Interval = _pollInterval * 1000 * 60;
				_pollTimer.Start();
			}
		}

		/// <summary>
		/// Schedules a single poll after x milliseconds; does nothing before StartPolling has
		/// created the timer.
		/// </summary>
		public void PollInXMs(int x)
		{
			if (_pollTimer != null)
			{
				_pollTimer.Interval = x;
				_pollTimer.Start();
			}
		}

		public void StopPolling()
		{
			if (_pollTimer != null)
			{
				_pollTimer.Stop();
				// Clearing the field also stops a tick already in progress from re-arming, since
				// OnPollTimerEvent checks for null.
				_pollTimer = null;
			}
		}

		private void OnPollTimerEvent(object sender, ElapsedEventArgs e)
		{
			try
			{
				// A copy of the keys is iterated so mappings added or removed by client events
				// during the poll do not break the loop.
				foreach (string ieeeAddress in _deviceMappings.Keys.ToList())
				{
					PollDevice(ieeeAddress);
				}
			}
			finally
			{
				// Re-armed in finally so one failing poll does not end periodic polling; with
				// PollInterval 30 the next tick is 1,800,000 ms later.
				if (_pollInterval > 0 && _pollTimer != null)
				{
					_pollTimer.Interval = _pollInterval * 1000 * 60;
					_pollTimer.Start();
				}
			}
		}

		/// <summary>
		/// Routes a page post to the feature page registered under that file name and returns its
		/// response text; unknown pages and exceptions both produce a JSON error string.
		/// </summary>
		public string PostBackProc(string page, string data, string user, int userRights)
		{
			try
			{
				Logger.LogDebug($"PostBackProc page={page}, data={data}");
				if (_featurePages.ContainsKey(page))
				{
					return _featurePages[page].PostBackProc(data, user, userRights);
				}
				else
				{
					return JsonError.CreateJson($"Page {page} does not exist in plugin {PLUGIN_NAME}");
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
				return JsonError.CreateJson($"Error during POST to {page} - {ex.Message}");
			}
		}

		/// <summary>
		/// Looks up the device and logs a failure, but always returns an empty string.
		/// </summary>
		public string GetJuiDeviceConfigPage(int deviceRef)
		{
			string sRet = "";
			try
			{
				HS.GetDeviceByRef(deviceRef);
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}

			return sRet;
		}

		/// <summary>
		/// Batches HomeSeer control events so each device or group receives a single combined
		/// command.
		/// </summary>
		public void ControlDevices(List<ControlEvent> controlEvents)
		{
			//{"ControlValue":0,"TargetRef":1913,"TargetType":5,"TrueValue":255}
			//Extra Data {"ieee_address":"0xcc86ecfffe62ad74","version":"1.0"}
			//"FriendlyName" : "RGB_lamp_2",
			//"Description" : "Control of the state",
			//"Name" : "state",
			//"ProductName" : "ZigbeePlus",
			//"Ref" : 1913,
			//"Location" : "MQTT Devices",
			//"Location2" : "MQTT Devices",
			//"Location3" : "MQTT Devices",
			//"Source" : ""

			try
			{
				if (Zigbee2MqttClient == null)
				{
					Logger.LogError("Cannot send command because the MQTT client is not initialized");
					return;
				}

				//group control calls by device
				Dictionary<string, List<ControlEvent>> deviceControlEvents = new Dictionary<string, List<ControlEvent>>();
				Dictionary<string, List<ControlEvent>> groupControlEvents = new Dictionary<string, List<ControlEvent>>();

				foreach (ControlEvent controlEvent in controlEvents)
				{
					// Each feature carries the IEEE address or group id in its extra data; an
					// event whose ref has neither is dropped without a log entry.
					string ieeeAddress = Utils.GetExtraData(controlEvent.TargetRef, PED_KEY_IEEE_ADDRESS);

					if (!string.IsNullOrEmpty(ieeeAddress))
					{
						if (!deviceControlEvents.ContainsKey(ieeeAddress))
						{
							deviceControlEvents[ieeeAddress] = new List<ControlEvent>();
						}
						// For example, a state event and a brightness event on two features of the
						// same lamp land in one list and later go out as one payload.
						deviceControlEvents[ieeeAddress].Add(controlEvent);
					}
					else
					{
						string groupId = Utils.GetExtraData(controlEvent.TargetRef, PED_KEY_GROUP_ID);
						if (!string.IsNullOrEmpty(groupId))
						{
							if (!groupControlEvents.ContainsKey(groupId))
							{
								groupControlEvents[groupId] = new List<ControlEvent>();
							}
							groupControlEvents[groupId].Add(controlEvent);
						}
					}
				}

				//send commands to devices
				foreach (KeyValuePair<string, List<ControlEvent>> dceKvp in deviceControlEvents)
				{
					try
					{
						// Per-target try and lookup so a missing mapping or a failing command
						// affects only that device.
						if (_deviceMappings.ContainsKey(dceKvp.Key))
						{
							Dictionary<string, object> payload = _deviceMappings[dceKvp.Key].GetCommand(dceKvp.Value);
							// Devices are addressed by IEEE address, which does not change when
							// the device is renamed.
							Zigbee2MqttClient.SendDeviceCommand(dceKvp.Key, payload);
						}
						else
						{
							Logger.LogError($"Cannot find device mapping for IEEE Address={dceKvp.Key}");
						}
					}
					catch (Exception ex)
					{
						Logger.LogError(ex.Message);
						Logger.LogTrace(ex.ToString());
					}
				}

				//send commands to groups
				foreach (KeyValuePair<string, List<ControlEvent>> gceKvp in groupControlEvents)
				{
					try
					{
						if (_groupMappings.ContainsKey(gceKvp.Key))
						{
							Dictionary<string, object> payload = _groupMappings[gceKvp.Key].GetCommand(gceKvp.Value);
							// Groups are addressed by their friendly name rather than their id.
							Zigbee2MqttClient.SendDeviceCommand(_groupMappings[gceKvp.Key].FriendlyName, payload);
						}
						else
						{
							Logger.LogError($"Cannot find group mapping for group ID={gceKvp.Key}");
						}
					}
					catch (Exception ex)
					{
						Logger.LogError(ex.Message);
						Logger.LogTrace(ex.ToString());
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
		/// Asks the mapping which properties to read and sends one poll request for them; unknown
		/// addresses and a missing client are logged, not thrown.
		/// </summary>
		public void PollDevice(string ieeeAddress)
		{
			try
			{
				if (Zigbee2MqttClient == null)
				{
					Logger.LogError("Cannot send command because the MQTT client is not initialized");
					return;
				}

				if (_deviceMappings.ContainsKey(ieeeAddress))
				{
					Dictionary<string, string> propertiesToPoll = _deviceMappings[ieeeAddress].GetPropertiesToPoll();
					Zigbee2MqttClient.PollDevice(ieeeAddress, propertiesToPoll);
				}
				else
				{
					Logger.LogError("Cannot find device mapping for IEEE Address=" + ieeeAddress);
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}
		}

		/// <summary>
		/// Returns true when the request was handed to the client without an exception; the mapping
		/// is removed only later, when a definition list no longer contains the device.
		/// </summary>
		public bool SendRemoveDeviceCommand(string ieeeAddress, bool forceRemove, bool block)
		{
			bool bRet = false;

			try
			{
				if (Zigbee2MqttClient == null)
				{
					Logger.LogError("Cannot delete device because the MQTT client is not initialized");
					return bRet;
				}

				Zigbee2MqttClient.RemoveDevice(ieeeAddress, forceRemove, block);
				bRet = true;
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}

			return bRet;
		}

		/// <summary>
		/// Reports Ok once a poll has been requested, not when values arrive; PollDevice logs its
		/// own failures, so they do not change the result.
		/// </summary>
		public EPollResponse UpdateStatusNow(int devOrFeatRef)
		{
			EPollResponse returnCode = EPollResponse.Unknown;
			try
			{
				string ieeeAddress = Utils.GetExtraData(devOrFeatRef, PED_KEY_IEEE_ADDRESS);
				// Set before the lookup so refs without an IEEE address, including group features,
				// and unmapped addresses report NotFound.
				returnCode = EPollResponse.NotFound;
				if (ieeeAddress != null && _deviceMappings.ContainsKey(ieeeAddress))
				{
					PollDevice(ieeeAddress);
					returnCode = EPollResponse.Ok;
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
				returnCode = EPollResponse.ErrorGettingStatus;
			}

			return returnCode;
		}

		/// <summary>
		/// Returns an empty string when the ref does not resolve to a device.
		/// </summary>
		private string GetDeviceFullName(int deviceRef)
		{
			string s = "";
			var hsDevice = HS.GetDeviceByRef(deviceRef);
			if (hsDevice != null)
			{
				// For example Location2 "Zigbee", Location "Office" and Name "DimmerUp" give
				// "Zigbee Office DimmerUp".
				s = hsDevice.Location2 + " " + hsDevice.Location + " " + hsDevice.Name;
			}
			return s;
		}

		/// <summary>
		/// Passes both names unchanged to the client; the mapping's own name is updated separately
		/// by the caller.
		/// </summary>
		public void RenameDevice(string from, string to)
		{
			try
			{
				if (Zigbee2MqttClient == null)
				{
					Logger.LogError("Cannot rename device because the MQTT client is not initialized");
					return;
				}

				Zigbee2MqttClient.RenameDevice(from, to);
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}
		}

		/// <summary>
		/// Handles only CONFIG_CHANGE events with a zero value in the second parameter and a Change
		/// action on a device ref; every other event is ignored.
		/// </summary>
		public void HsEvent(HSEvent eventType, object[] parms)
		{
			try
			{
				if (eventType == HSEvent.CONFIG_CHANGE)
				{
					// The parameter array is cast by position; a shorter array or another type
					// throws and is logged by the catch below.
					int currRef = (int)parms[1];
					if (currRef == 0)
					{
						int dvRef = (int)parms[3];
						EConfigChangeAction action = (EConfigChangeAction)(int)parms[4];

						switch (action)
						{
							case EConfigChangeAction.Change:

								if (HS.IsRefDevice(dvRef))
								{
									string szChanges = (string)parms[5];
									//Name:DimmerUp#Location:Office#Location2:Zigbee#Location3:#

									if (szChanges.Contains("Name") || szChanges.Contains("Location"))
									{
										// Matches on the HomeSeer device ref stored in the
										// mapping; a changed device that this plug-in does not map
										// is ignored.
										DeviceMapping dm = _deviceMappings.Values.FirstOrDefault(m => m.HsDeviceRef == dvRef);
										if (dm != null)
										{
											string fullName = GetDeviceFullName(dvRef);
											// Renames the bridge device to the HomeSeer full name
											// and records that name on the mapping, so the
											// mapping's name matches the new bridge name before
											// later updates are matched by friendly name.
											RenameDevice(dm.FriendlyName, fullName);
											dm.SetHsDeviceFullName(fullName);
										}
									}
								}
								break;
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}
		}
	}
}
