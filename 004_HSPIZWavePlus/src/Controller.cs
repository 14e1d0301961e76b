/*
 * Acts as the single plugin-wide hub that owns the list of Z-Wave network controllers and the
 * registered web pages, and routes the plugin's HomeSeer requests to the right network. The plugin
 * class must set HS before calling Init. Init registers the pages, loads or migrates the network
 * list from the plugin INI file, and starts the networks on a background thread. Requests that
 * name a device are routed by reading the home ID stored in that device's extra data and matching
 * it against each network's hexadecimal home ID. The network list order is saved as a
 * comma-separated ID list and reused on the next start.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;

using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Constants;
using Constants = HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Systems;
using HomeSeer.Jui.Views;

using Newtonsoft.Json.Linq;

using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.FeaturePages;
using HSPI_ZWavePlus.Events;

namespace HSPI_ZWavePlus
{
  internal class Controller
  {
    public const string PLUGIN_ID = "ZWavePlus";
    public const string PLUGIN_NAME = "Z-Wave Plus";
    public const string PLUGIN_BIN_DIR = "./bin/" + PLUGIN_ID;
    public const string PLUGIN_DATA_DIR = "./Data/" + PLUGIN_ID;

    public const string INI_SECTION_GENERAL = "GENERAL";
    public const string INI_SECTION_ZWAVE_JS_UI = "ZWAVE_JS_UI";
    public const string INI_SECTION_NETWORK_CONTROLLER_PREFIX = "NETWORK_CONTROLLER_";

    public const string INI_KEY_NETWORK_CONTROLLER_IDS = "network_controller_ids";
    public const string INI_KEY_NETWORK_CONTROLLER_FRIENDLY_NAME = "friendly_name";
    public const string INI_KEY_NETWORK_CONTROLLER_DISABLED = "disabled";
    public const string INI_KEY_NODE_USER_CODE_ALIASES = "user_code_aliases";

    //INI keys used to be used in the "ZWAVE_JS_UI" section
    public const string INI_KEY_ZWAVE_JS_UI_IP_ADDRESS = "ip_address";
    public const string INI_KEY_ZWAVE_JS_UI_WS_PORT = "ws_port";
    public const string INI_KEY_ZWAVE_JS_UI_PORT = "ui_port";
    public const string INI_KEY_ZWAVE_JS_UI_VERSION = "version";
    public const string INI_KEY_ZWAVE_JS_UI_EXTERNAL = "external";
    public const string INI_KEY_ZWAVE_JS_UI_SHOW_FRONT_END = "show_front_end";
    public const string INI_KEY_ZWAVE_JS_UI_SERIAL_PORT = "serial_port";
    public const string INI_KEY_ZWAVE_JS_UI_INTERFACE_CONNECTION_TYPE = "interface_connection_type";
    public const string INI_KEY_ZWAVE_JS_UI_LATEST_PROCESS_ID = "latest_process_id";


    public const string INI_KEY_GENERAL_EVENT_ACTION_QUEUE_CAPACITY = "event_action_queue_capacity";

    /// <summary>
    /// Keys into a device's plugin extra data; the home ID entry is what each device-routing method
    /// below reads to find the owning network.
    /// </summary>
    public const string PED_KEY_HOME_ID = "home_id";
    public const string PED_KEY_NODE_ID = "node_id";
    public const string PED_KEY_ENDPOINT = "endpoint";
    public const string PED_KEY_COMMAND_CLASS_ID = "cc_id";
    public const string PED_KEY_PROPERTY = "property";
    public const string PED_KEY_PROPERTY_KEY = "property_key";
    public const string PED_KEY_VALUE_TYPE = "value_type";

    public const string PED_KEY_VERSION = "version";

    public const string PED_KEY_IS_LISTENING = "is_listening";
    public const string PED_KEY_IS_FREQUENT_LISTENING = "is_frequent_listening";

    public const int ZNetZWavePort = 2001;

    /// <summary>
    /// Created lazily by GetInstance; s_objLock guards only its first creation.
    /// </summary>
    private static Controller s_objSingletonInstance = null;
    private static readonly object s_objLock = new object();
    /// <summary>
    /// Null when no network has been added yet; disabled networks count, since it reads the full
    /// list.
    /// </summary>
    public NetworkController FirstNetworkController
    {
      get { return _networkControllers.FirstOrDefault(); }
    }
    /// <summary>
    /// Filters on Disabled at each read, so the result reflects each network's current state;
    /// FindAll builds a new list on every call.
    /// </summary>
    public IEnumerable<NetworkController> EnabledNetworkControllers
    {
      get { return _networkControllers.FindAll(n => !n.Disabled); }
    }
    public IEnumerable<NetworkController> AllNetworkControllers
    {
      get { return _networkControllers; }
    }
    /// <summary>
    /// True with two or more networks, disabled ones included.
    /// </summary>
    public bool ManageMultipleNetworks
    {
      get { return _networkControllers.Count > 1;}
    }

    /// <summary>
    /// Double-checked locking: the outer null test skips the lock once the instance exists, and the
    /// inner test stops two threads that both passed the outer test from each creating an instance.
    /// </summary>
    public static Controller GetInstance()
    {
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

    // INI Settings Filename
    private string _iniFile = PLUGIN_ID + ".ini";
    /// <summary>
    /// Pages are keyed by FileName, which is also the page name HomeSeer passes to PostBackProc;
    /// the presence of a key also records whether that page is currently registered with HomeSeer.
    /// </summary>
    private Dictionary<string, AbstractFeaturePage> _featurePages = new Dictionary<string, AbstractFeaturePage>();
    /// <summary>
    /// Order matters: it decides FirstNetworkController, the order networks start in, and the order
    /// their IDs are saved to the INI file.
    /// </summary>
    private List<NetworkController> _networkControllers = new List<NetworkController>();
    /// <summary>
    /// Created once in Init but registered only while some network shows the front end; see
    /// RegisterUnregisterFrontEndPage.
    /// </summary>
    private ZWaveJsFrontEndPage _frontEndPage;

    private Controller()
    {
    }

    public IHsController HS { get; set; }
    public string IniFile
    {
      get { return _iniFile; }
    }

    /// <summary>
    /// Read from HomeSeer's own settings.ini in Init; false until then.
    /// </summary>
    public bool Location1DisplayFirst { get; private set; }

    /// <summary>
    /// Returns an empty string on success, or the full exception text when any step throws; a throw
    /// skips the remaining steps, so later pages, networks or the start thread are not set up.
    /// </summary>
    public string Init()
    {
      string errorMessage = "";
      try
      {
        Logger.Init();
        Logger.LogInfo("{0} version {1}", PLUGIN_ID, Assembly.GetEntryAssembly().GetName().Version);
        // ORs the TLS 1.1 and 1.2 flags into the existing set rather than replacing it, so
        // protocols already enabled stay enabled.
        ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        // The added callback accepts a server certificate only when the SSL policy check reported
        // no errors.
        ServicePointManager.ServerCertificateValidationCallback += (sender, certificate, chain, sslPolicyErrors) => sslPolicyErrors == SslPolicyErrors.None;
        Location1DisplayFirst = Convert.ToBoolean(HS.GetINISetting("Settings", "bLocationFirst", "False", "settings.ini"));

        // Only the add-device page goes through HomeSeer's device inclusion registration instead
        // of the feature page list.
        RegisterFeaturePage(new AddDevicePage(), true);
        RegisterFeaturePage(new RemoveDevicePage());
        RegisterFeaturePage(new ManageDevicesPage());
        RegisterFeaturePage(new AddNetworkPage());
        RegisterFeaturePage(new DeviceDiagPage());
        RegisterFeaturePage(new UpdateDeviceFirmwarePage());
        RegisterFeaturePage(new AdvancedControllerFunctionsPage());
        RegisterFeaturePage(new ManageLocksPage());
        RegisterFeaturePage(new ManageAssociationsPage());
        RegisterFeaturePage(new SettingsPage());
        _frontEndPage = new ZWaveJsFrontEndPage();

        // A device has been added or deleted or an existing one has been edited in the web/ajax interface of HomeSeer.
        HS.RegisterEventCB(Constants.HSEvent.CONFIG_CHANGE, PLUGIN_ID);

        // Holds the comma-separated network IDs written by SaveNetworkControllersIds; for example,
        // "a,b" yields two controllers in that order.
        string networkIds = HS.GetINISetting(INI_SECTION_GENERAL, INI_KEY_NETWORK_CONTROLLER_IDS, "", IniFile);

        //No  networkIds = either a first time install or the inss file was deleted.
        if(string.IsNullOrEmpty(networkIds))
        {
          //Migrate a version < 1.0.1.0 single network configuration into first network controller.
          Dictionary<string, string> zwaveJsUISettings = HS.GetIniSection(INI_SECTION_ZWAVE_JS_UI, IniFile);
          // The ws_port key marks an older single-network configuration; without it no network is
          // created, and GetPluginstatus then points the user to the Add Network page.
          if(zwaveJsUISettings != null && zwaveJsUISettings.ContainsKey(INI_KEY_ZWAVE_JS_UI_WS_PORT))
          {
            // AddNetworkController already saves the new ID list, so the next start takes the else
            // branch instead of migrating again.
            NetworkController nc = AddNetworkController("Network 1");
            foreach(KeyValuePair<string , string> setting in zwaveJsUISettings)
            {
              // Every old key except version is copied into the new network's own settings and
              // then cleared in the old section.
              if(setting.Key != INI_KEY_ZWAVE_JS_UI_VERSION)
              {
                nc.SaveIniSetting(setting.Key, setting.Value);
                HS.SaveINISetting(INI_SECTION_ZWAVE_JS_UI, setting.Key, "", IniFile);
              }
            }
            string previousStorePath = PLUGIN_BIN_DIR + "/store";
            // The old shared store folder is renamed to a name suffixed with the new network's ID,
            // but only when it exists and is not empty.
            if(System.IO.Directory.Exists(previousStorePath) && !Util.Utils.IsDirectoryEmpty(previousStorePath))
            {
              System.IO.Directory.Move(previousStorePath, PLUGIN_BIN_DIR + "/store_" + nc.Id);
            }
          }
        }
        else
        {  
          foreach(string id in networkIds.Split(','))
          {
            // Trim tolerates spaces after the commas, as in "a, b".
            _networkControllers.Add(NetworkController.CreateFromId(id.Trim()));
          }
        }

        // Must run after _frontEndPage is created and the network list is loaded, since it reads
        // both.
        RegisterUnregisterFrontEndPage();
        //Start the controllers on a separate thread so it does not block plug-in start-up
        // if the front-end web server is enabled.
        new Thread(() =>
        {
          try
          {
            foreach(NetworkController nc in _networkControllers)
            {
              nc.Init();
              nc.Start(waitForClientInit: false, restart: false);
            }
          }
          catch(Exception e)
          {
            Logger.LogError(e.Message);
            Logger.LogDebug(e.ToString());
          }
        }).Start();
        Logger.LogDebug("Initialized");
      }
      catch(Exception ex)
      {
        errorMessage = ex.ToString();
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }
      return errorMessage;
    }

    /// <summary>
    /// Networks are shut before the logger so their shutdown can still log; clearing HS afterwards
    /// means any later call that uses HS fails until it is set again.
    /// </summary>
    public void Shutdown()
    {
      try
      {
        Logger.LogInfo("Shutting Down plug-in");
        foreach(NetworkController nc in _networkControllers)
        {
          nc.Shut();
        }
        _featurePages.Clear();
        Logger.Shut();
        HS = null;
      }
      catch(Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }
    }

    /// <summary>
    /// A page whose FileName is already in the dictionary is ignored, so registering the same page
    /// twice registers it once.
    /// </summary>
    private void RegisterFeaturePage(AbstractFeaturePage page, bool isDeviceIncPage = false)
    {
      if(!_featurePages.ContainsKey(page.FileName))
      {
        if(isDeviceIncPage)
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
    /// <summary>
    /// The device inclusion variant is removed by plugin ID alone, because HomeSeer's call takes no
    /// file name.
    /// </summary>
    private void UnregisterFeaturePage(AbstractFeaturePage page, bool isDeviceIncPage = false)
    {
      if(_featurePages.ContainsKey(page.FileName))
      {
        if(isDeviceIncPage)
        {
          HS.UnregisterDeviceIncPage(PLUGIN_ID);
        }
        else
        {
          HS.UnregisterFeaturePage(PLUGIN_ID, page.FileName);
        }
        _featurePages.Remove(page.FileName);
      }
    }

    /// <summary>
    /// Returns true only when this call registered or unregistered the page. For example, if the
    /// page is not registered and one network has ShowZWaveJsFrontEnd set, the page is registered
    /// and the call returns true; calling again returns false.
    /// </summary>
    public bool RegisterUnregisterFrontEndPage()
    {
      bool changed = false;
      bool frontEndPageIsRegistered = _featurePages.ContainsKey(_frontEndPage.FileName);
      bool frontEndPageShouldBeRegistered = false;

      foreach(NetworkController nc in _networkControllers)
      {
        if(nc.ShowZWaveJsFrontEnd)
        {
          frontEndPageShouldBeRegistered = true;
          break;
        }
      }
      if(!frontEndPageIsRegistered & frontEndPageShouldBeRegistered)
      {
        RegisterFeaturePage(_frontEndPage);
        changed = true;
      }
      else if(frontEndPageIsRegistered && !frontEndPageShouldBeRegistered)
      {
        UnregisterFeaturePage(_frontEndPage);
        changed = true;
      }
      return changed;
    }

    /// <summary>
    /// With no networks at all, an Info status links to the Add Network page; otherwise the result
    /// is the status of the enabled network that ranks highest, starting from Ok.
    /// </summary>
    public PluginStatus GetPluginstatus()
    {
      if(_networkControllers.Count == 0)
      {
        return PluginStatus.Info("Go to the <a href='/ZWavePlus/add-network.html'>Add Network page</a> to add your first Z-Wave Network.");
      }
      else
      {
        List<PluginStatus> statusList = new List<PluginStatus>();
        foreach(NetworkController nc in EnabledNetworkControllers)
        {
          statusList.Add(nc.GetPluginstatus());
        }

        PluginStatus mostCriticalstatus = PluginStatus.Ok();
        foreach(PluginStatus status in statusList)
        {
          // Strict greater-than keeps the first of equally ranked statuses: for ranks 1, 2, 2, the
          // first status with rank 2 wins. If every network is disabled, the loop never runs and
          // Ok is returned.
          if(status.Status > mostCriticalstatus.Status)
          {
            mostCriticalstatus = status;
          }
        }
        return mostCriticalstatus;
      }
    }

    /// <summary>
    /// page is the FileName key used in _featurePages; unknown pages and any exception thrown by a
    /// page come back as a JSON error string instead of propagating to HomeSeer.
    /// </summary>
    public string PostBackProc(string page, string data, string user, int userRights)
    {
      try
      {
        Logger.LogTrace("PostBackProc page={0}, data={1}", page, data);
        if(_featurePages.ContainsKey(page))
        {
          return _featurePages[page].PostBackProc(data, user, userRights);
        }
        else
        {
          return HomeSeer.PluginSdk.Features.Responses.JsonError.CreateJson("Page " + page + " does not exist in plugin " + Controller.PLUGIN_NAME);
        }
      }
      catch(Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
        return HomeSeer.PluginSdk.Features.Responses.JsonError.CreateJson("Error during POST to " + page + " - " + ex.Message);
      }
    }

    /// <summary>
    /// Only root devices are handled; a feature reference or an unknown home ID is logged and
    /// yields an empty string.
    /// </summary>
    public string GetDeviceConfigPage(int deviceRef)
    {
      string result = "";
      try
      {
        if(HS.IsRefDevice(deviceRef))
        {
          string homeId = Util.Utils.GetExtraData(deviceRef, PED_KEY_HOME_ID);
          NetworkController networkController = GetNetworkControllerByHomeId(homeId);
          if(networkController != null)
          {
            result = networkController.GetDeviceConfigPage(deviceRef);
          }
          else
          {
            Logger.LogError("GetDeviceConfigPage: Unknown Home ID = " + homeId);
          }
        }
        else
        {
          Logger.LogError("GetDeviceConfigPage: There is no config page implemented for " + Controller.PLUGIN_ID + " features");
        }
      }
      catch(Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }
      return result;
    }

    /// <summary>
    /// Defaults to true, so a call that cannot be routed to a network still reports success; only
    /// the network's own answer can return false.
    /// </summary>
    public bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef)
    {
      bool result = true;
      try
      {
        if(HS.IsRefDevice(deviceRef))
        {
          string homeId = Util.Utils.GetExtraData(deviceRef, PED_KEY_HOME_ID);
          NetworkController networkController = GetNetworkControllerByHomeId(homeId);
          if(networkController != null)
          {
            result = networkController.OnDeviceConfigChange(deviceConfigPage, deviceRef);
          }
          else
          {
            Logger.LogError("OnDeviceConfigChange: Unknown Home ID = " + homeId);
          }
        }
        else
        {
          Logger.LogError("OnDeviceConfigChange: There is no config page implemented for " + Controller.PLUGIN_ID + " features");
        }
      }
      catch(Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }
      return result;
    }

    /// <summary>
    /// Events are grouped by their device's home ID, so each network receives one call with all of
    /// its events in their original relative order. For example, events on networks A, B, A give A
    /// a list of two and B a list of one.
    /// </summary>
    public void ControlDevices(List<ControlEvent> controlEvents)
    {
      try
      {
        Dictionary<string, List<ControlEvent>> controlEventByNetwork = new Dictionary<string, List<ControlEvent>>();
        foreach(ControlEvent ce in controlEvents)
        {
          string homeId = Util.Utils.GetExtraData(ce.TargetRef, PED_KEY_HOME_ID);
          if(!controlEventByNetwork.ContainsKey(homeId))
          {
            controlEventByNetwork[homeId] = new List<ControlEvent>();
          }
          controlEventByNetwork[homeId].Add(ce);
        }

        foreach(KeyValuePair<string, List<ControlEvent>> homeIdControlEventList in controlEventByNetwork)
        {
          NetworkController networkController = GetNetworkControllerByHomeId(homeIdControlEventList.Key);
          if(networkController != null)
          {
            networkController.ControlDevices(homeIdControlEventList.Value);
          }
          else
          {
            Logger.LogError("ControlDevices: Unknown Home ID = " + homeIdControlEventList.Key);
          }
        }
      }
      catch(Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }
    }

    /// <summary>
    /// Skipped means no network owns the reference's home ID; Failed is returned only when an
    /// exception is thrown.
    /// </summary>
    public EPollResponse UpdateStatusNow(int devOrFeatRef)
    {
      try
      {
        string homeId = Util.Utils.GetExtraData(devOrFeatRef, PED_KEY_HOME_ID);
        NetworkController networkController = GetNetworkControllerByHomeId(homeId);
        if(networkController != null)
        {
          return networkController.UpdateStatusNow(devOrFeatRef);
        }
        return EPollResponse.Skipped;
      }
      catch(Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }

      return EPollResponse.Failed;
    }

    /// <summary>
    /// Acts only on device config changes (parms[1] equal to 0) that add or edit a device or
    /// feature owned by this plugin, and only when the description mentions Name or Location; the
    /// change is then pushed into that node's mapping.
    /// </summary>
    public void HsEvent(HSEvent eventType, object[] parms)
    {
      try
      {
        if(eventType == Constants.HSEvent.CONFIG_CHANGE && ((int)parms[1]) == 0)     //parms[1] = 0 for a device, 1 for an event
        {
          //parms[3] -> Reference / parms[4] -> EConfigChangeAction / parms[5] -> Description

          int dvRef = (int)parms[3];
          EConfigChangeAction action = (EConfigChangeAction)(int)parms[4];
          if((action == EConfigChangeAction.DeviceAdded || action == EConfigChangeAction.DeviceEdit || action == EConfigChangeAction.FeatureEdit) &&
            (string)HS.GetPropertyByRef(dvRef, EProperty.Interface) == Controller.PLUGIN_ID)
          {
            string description = (string)parms[5];
            if(description.Contains("Name") || description.Contains("Location")) // a name or location has been changed in the devices editing page of HomeSeer.
            {
              string homeId = Util.Utils.GetExtraData(dvRef, Controller.PED_KEY_HOME_ID);
              NetworkController networkController = GetNetworkControllerByHomeId(homeId);
              if(networkController != null)
              {
                // The node ID comes from the changed reference's extra data, which may belong to a
                // feature; the mapping's HsDeviceRef then gives the root device to reload with its
                // features.
                int nodeId = Convert.ToInt32(Util.Utils.GetExtraData(dvRef, Controller.PED_KEY_NODE_ID));
                if(networkController.DeviceMappings.ContainsKey(nodeId))
                {
                  HsDevice hsd = HS.GetDeviceWithFeaturesByRef(networkController.DeviceMappings[nodeId].HsDeviceRef);
                  if(hsd != null)
                  {
                    // The second argument tells the mapping whether the edited reference was the
                    // device itself or one of its features.
                    networkController.DeviceMappings[nodeId].UpdateHsDeviceAndFeatures(hsd, HS.IsRefDevice(dvRef));
                  }
                }
              }
            }
          }
        }
      }
      catch(Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }
    }

    /// <summary>
    /// Returns the first network whose hex home ID equals the given string under ordinal
    /// comparison, or null if none matches, so case and formatting must match exactly.
    /// </summary>
    public NetworkController GetNetworkControllerByHomeId(string homeId)
    {
      return _networkControllers.Find(n => n.ZWaveHomeIdAsHex == homeId);
    }
    public NetworkController GetNetworkControllerByNetworkId(string networkId)
    {
      return _networkControllers.Find(n => n.Id == networkId);
    }

    /// <summary>
    /// Written in list order so that Init recreates the networks in the same order.
    /// </summary>
    private void SaveNetworkControllersIds()
    {
      List<string> networkIds = new List<string>();
      foreach(NetworkController nc in _networkControllers)
      {
        networkIds.Add(nc.Id);
      }
      HS.SaveINISetting(INI_SECTION_GENERAL, INI_KEY_NETWORK_CONTROLLER_IDS, string.Join(",", networkIds), IniFile);
    }

    /// <summary>
    /// The ID list is saved immediately, so the new network survives a restart even before any of
    /// its own settings are written.
    /// </summary>
    public NetworkController AddNetworkController(string networkName)
    {
      NetworkController nc = NetworkController.CreateNew(networkName);
      _networkControllers.Add(nc);
      SaveNetworkControllersIds();
      return nc;
    }

    /// <summary>
    /// Returns false and changes nothing when no network has that ID; otherwise the network's
    /// Delete runs before it leaves the list, and the shorter ID list is saved.
    /// </summary>
    public bool DeleteNetworkController(string networkId)
    {
      bool result = false;
      NetworkController nc = GetNetworkControllerByNetworkId(networkId);
      if(nc != null)
      {
        nc.Delete();
        result = _networkControllers.Remove(nc);
        SaveNetworkControllersIds();
      }
      return result;
    }

    public DeviceMapping GetDeviceMappingByDeviceRef(int dvRef)
    {
      DeviceMapping result = null;
      try
      {
        string homeId = Util.Utils.GetExtraData(dvRef, PED_KEY_HOME_ID);
        NetworkController networkController = GetNetworkControllerByHomeId(homeId);
        if(networkController != null)
        {
          result = networkController.GetDeviceMappingByDeviceRef(dvRef);
        }
      }
      catch(Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }
      return result;
    }

    /// <summary>
    /// Only enabled networks contribute; OrderBy is deferred, so sorting happens when the caller
    /// enumerates the list gathered here.
    /// </summary>
    public IOrderedEnumerable<DeviceMapping> GetAllDeviceMappingsSortedByFullName()
    {
      List<DeviceMapping> allDeviceMappings = new List<DeviceMapping>();
      foreach (NetworkController nc in EnabledNetworkControllers)
      {
        allDeviceMappings.AddRange(nc.DeviceMappingsList);
      }

      return allDeviceMappings.OrderBy(d => d.FullName);
    }

    /// <summary>
    /// Returns false when there are no enabled networks.
    /// </summary>
    public bool AtLeastOneNetworkNotInitialized()
    {
      foreach(NetworkController nc in EnabledNetworkControllers)
      {
        if(!nc.ZWaveJsClientInitialized)
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Blocks the caller until the node's asynchronous read finishes; Task.Run runs the awaited
    /// work off the caller's context. Returns -1 when the network or node is not found.
    /// </summary>
    public int GetConfigParameterValue(string homeId, int nodeId, int parameter)
    {
      NetworkController network = GetNetworkControllerByHomeId(homeId);
      if(network != null)
      {
        if(network.DeviceMappings.ContainsKey(nodeId))
        {
          return Task.Run(async () => await network.DeviceMappings[nodeId].GetConfigParameterValue(parameter)).GetAwaiter().GetResult();
        }
        else
        {
          Logger.LogError($"GetConfigParameterValue: node {nodeId} on network {homeId} was not found.");
          return -1;
        }
      }
      else
      {
        Logger.LogError("GetConfigParameterValue: Home ID network was not found  (" + homeId + ").");
      }
    return -1;
    }

    /// <summary>
    /// Uses the same blocking pattern as GetConfigParameterValue; returns false when the network or
    /// node is missing.
    /// </summary>
    public bool SetConfigParameterValue(string homeId, int nodeId, int parameter, int value)
    {
      NetworkController network = GetNetworkControllerByHomeId(homeId);
      if(network != null)
      {
        if(network.DeviceMappings.ContainsKey(nodeId))
        {
          return Task.Run(async () => await network.DeviceMappings[nodeId].SetConfigParameterValue(parameter, value, 1)).GetAwaiter().GetResult();
        }
        else
        {
          Logger.LogError($"SetConfigParameterValue: node {nodeId} on network {homeId} was not found.");
          return false;
        }
      }
      else
      {
        Logger.LogError("SetConfigParameterValue: Home ID network was not found  (" + homeId + ").");
      }
      return false;
    }

    /// <summary>
    /// A null result from the node's poll is logged and mapped to -1, the same value returned for a
    /// missing network or node.
    /// </summary>
    public int PollConfigParameterValue(string homeId, int nodeId, int parameter)
    {
      NetworkController network = GetNetworkControllerByHomeId(homeId);
      if(network != null)
      {
        if(network.DeviceMappings.ContainsKey(nodeId))
        {
          int? result = Task.Run(async () => await network.DeviceMappings[nodeId].PollConfigParameterValue(parameter)).GetAwaiter().GetResult();
          if(result.HasValue)
          {
            return result.Value;
          }
          else
          {
            Logger.LogError($"PollConfigParameterValue: failed to poll parameter {parameter} for node {nodeId} on network {homeId}.");
            return -1;
          }
        }
        else
        {
          Logger.LogError($"PollConfigParameterValue: node {nodeId} on network {homeId} was not found.");
          return -1;
        }
      }
      else
      {
        Logger.LogError("PollConfigParameterValue: Home ID network was not found  (" + homeId + ").");
      }
    return -1;
    }

    /// <summary>
    /// Blocks until the node's ping completes and returns its result, or false when the network or
    /// node is unknown.
    /// </summary>
    public bool PingNode(string homeId, int nodeId)
    {
      NetworkController network = GetNetworkControllerByHomeId(homeId);
      if(network != null)
      {
        if(network.DeviceMappings.ContainsKey(nodeId))
        {
          return Task.Run(async () => await network.DeviceMappings[nodeId].Ping()).GetAwaiter().GetResult();
        }
        else
        {
          Logger.LogError($"PingNode: node {nodeId} on network {homeId} was not found.");
          return false;
        }
      }
      else
      {
        Logger.LogError("PingNode: Home ID network was not found  (" + homeId + ").");
      }
      return false;
    }
  }
}
