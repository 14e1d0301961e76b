/*
 * Serves the Zigbee2MQTT back-end page by mapping each request key to a handler that returns page
 * actions for the page script to apply, such as setting HTML or values, toggling disabled, showing
 * or hiding sections, and showing popups. Two builders do most of the work: one rebuilds the
 * adapter inputs from the server's saved settings, and the other turns the install, start and run
 * state into status text and button enablement. Loading the page returns both sets and schedules a
 * refresh callback. Each refresh schedules the next one and resends actions only when the server
 * state differs from the snapshot kept in three fields. Start, stop, save and export act on the
 * shared controller's Zigbee2MqttServer and then return the matching builder's actions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZigbeePlus.Util;
using NLog;

namespace HSPI_ZigbeePlus.FeaturePages
{
  #region "Z2M BackEnd Page"

  internal class Z2MBackEndPage : AbstractFeaturePage
  {
    // Keys used for callbacks
    private const string LoadPageKey = "load-page";
    /// <summary>
    /// Each key is registered in the constructor; RefreshPageKey is also put back into the callback
    /// action built in RefreshPageAux, which keeps the refreshes chaining.
    /// </summary>
    private const string RefreshPageKey = "refresh-page";
    private const string ExportDataKey = "export-data";
    private const string StartKey = "start";
    private const string StopKey = "stop";
    private const string SaveSettingsKey = "save-settings";
    private const string ZNetSelectedKey = "znet-selected";

    // Export file
    private const string ExportFileName = "z2m_data.zip";
    /// <summary>
    /// The URI and the path name the same archive: ZipData writes it under the relative html/export
    /// folder, resolved against the process working directory, and the download action points the
    /// browser at /export/z2m_data.zip.
    /// </summary>
    private const string ExportFileUri = "/export/" + ExportFileName;
    private const string ExportFilePath = "./html/export/" + ExportFileName;

    public override string FileName { get; set; } = "z2m-backend.html";
    public override string Title { get; set; } = "Zigbee2MQTT Back-End";

    /// <summary>
    /// Last observed server state, written at the end of every refresh and compared on the next
    /// one; all start false.
    /// </summary>
    private bool _z2mIsInstalling;
    private bool _z2mIsStarting;
    private bool _z2mIsRunning;

    /// <summary>
    /// Shared controller; every handler here reaches the server through its Zigbee2MqttServer.
    /// </summary>
    private Controller _controller = Controller.GetInstance();

    public Z2MBackEndPage()
    {
      RegisterRequestCallback(LoadPageKey, LoadPage);
      RegisterRequestCallback(RefreshPageKey, RefreshPage);
      RegisterRequestCallback(ExportDataKey, ExportData);
      RegisterRequestCallback(StartKey, StartZ2M);
      RegisterRequestCallback(StopKey, StopZ2M);
      RegisterRequestCallback(SaveSettingsKey, SaveSettings);
      RegisterRequestCallback(ZNetSelectedKey, OnZNetSelected);
    }

    /// <summary>
    /// The branches are checked in order, so installing wins over starting and starting wins over
    /// running; a server reporting both IsStarting and IsRunning shows the starting message. Stop
    /// stays enabled while starting or running, and export is enabled only when none of the three
    /// states holds.
    /// </summary>
    private List<FeaturePageAction> GetPageActionsForStatusUpdate()
    {
      List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

      string html;

      if (_controller.Zigbee2MqttServer.IsInstalling)
      {
        html = "Zigbee2MQTT is being installed, this can take a while, please wait...";
        pageActions.Add(new FeaturePageAction("add_prop", "#start-btn", "disabled"));
        pageActions.Add(new FeaturePageAction("add_prop", "#stop-btn", "disabled"));
        pageActions.Add(new FeaturePageAction("add_prop", "#export-btn", "disabled"));
      }
      else if (_controller.Zigbee2MqttServer.IsStarting)
      {
        html = "Zigbee2MQTT is starting, please wait...";
        pageActions.Add(new FeaturePageAction("add_prop", "#start-btn", "disabled"));
        pageActions.Add(new FeaturePageAction("remove_prop", "#stop-btn", "disabled"));
        pageActions.Add(new FeaturePageAction("add_prop", "#export-btn", "disabled"));
      }
      else if (_controller.Zigbee2MqttServer.IsRunning)
      {
        html = "Zigbee2MQTT is running (NodeJs PID=" + _controller.Zigbee2MqttServer.NodePid + ")";
        pageActions.Add(new FeaturePageAction("add_prop", "#start-btn", "disabled"));
        pageActions.Add(new FeaturePageAction("remove_prop", "#stop-btn", "disabled"));
        pageActions.Add(new FeaturePageAction("add_prop", "#export-btn", "disabled"));
      }
      else
      {
        html = "Zigbee2MQTT is NOT running. Check the Zigbee Adapter settings above and try to start again.";
        pageActions.Add(new FeaturePageAction("remove_prop", "#start-btn", "disabled"));
        pageActions.Add(new FeaturePageAction("add_prop", "#stop-btn", "disabled"));
        pageActions.Add(new FeaturePageAction("remove_prop", "#export-btn", "disabled"));
      }

      // Adapter inputs and the save button are disabled whenever any of the three states holds, so
      // they cannot be edited while the server is busy; init_select follows each select toggle so
      // the styled widget picks up the new disabled state.
      if (_controller.Zigbee2MqttServer.IsInstalling || _controller.Zigbee2MqttServer.IsStarting ||
          _controller.Zigbee2MqttServer.IsRunning)
      {
        pageActions.Add(new FeaturePageAction("add_prop", "#connection-type", "disabled"));
        pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));
        
        pageActions.Add(new FeaturePageAction("add_prop", "#serial-port", "disabled"));
        pageActions.Add(new FeaturePageAction("init_select", "#serial-port"));
        
        pageActions.Add(new FeaturePageAction("add_prop", "#znet", "disabled"));
        pageActions.Add(new FeaturePageAction("init_select", "#znet"));
        
        pageActions.Add(new FeaturePageAction("add_prop", "#network-url", "disabled"));
        
        pageActions.Add(new FeaturePageAction("add_prop", "#adapter-type", "disabled"));
        pageActions.Add(new FeaturePageAction("init_select", "#adapter-type"));

        pageActions.Add(new FeaturePageAction("add_prop", "#save-settings-btn", "disabled"));
      }
      else
      {
        pageActions.Add(new FeaturePageAction("remove_prop", "#connection-type", "disabled"));
        pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));
        
        pageActions.Add(new FeaturePageAction("remove_prop", "#serial-port", "disabled"));
        pageActions.Add(new FeaturePageAction("init_select", "#serial-port"));
        
        pageActions.Add(new FeaturePageAction("remove_prop", "#znet", "disabled"));
        pageActions.Add(new FeaturePageAction("init_select", "#znet"));
        
        pageActions.Add(new FeaturePageAction("remove_prop", "#network-url", "disabled"));
        
        pageActions.Add(new FeaturePageAction("remove_prop", "#adapter-type", "disabled"));
        pageActions.Add(new FeaturePageAction("init_select", "#adapter-type"));

        pageActions.Add(new FeaturePageAction("remove_prop", "#save-settings-btn", "disabled"));
      }

      // The status text comes from whichever branch matched above.
      pageActions.Add(new FeaturePageAction("set_html", "#status-div", html));

      pageActions.Add(new FeaturePageAction("init_tooltips"));
      
      return pageActions;
    }

    /// <summary>
    /// Rebuilds the adapter inputs from the saved serial port setting, which holds either a device
    /// name or a URL. The connection type is chosen in order: Z-NET when the URL's host equals a
    /// found system's LocalIp, otherwise network when the setting contains "://", otherwise serial.
    /// </summary>
    private List<FeaturePageAction> GetPageActionsForAdapterSettingsUpdate()
    {
      List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

      string selectedPort = _controller.Zigbee2MqttServer.GetSerialPort();
      List<HsSystem> zNets = FindHsSystems.GetZNetSystems();
      HsSystem zNetSelected = zNets?.FirstOrDefault(m => selectedPort != null && (selectedPort.Contains("://" + m.LocalIp + ":") || selectedPort.EndsWith("://" + m.LocalIp)));

      // Build HTML for the Serial Port Settings
      pageActions.Add(new FeaturePageAction("set_html", "#serial-port-div", BuildSerialPortSelect(selectedPort)));
      pageActions.Add(new FeaturePageAction("init_select", "#serial-port"));

      // Build HTML for the Z-NET (will hide it if there is none found)
      pageActions.Add(new FeaturePageAction("set_html", "#znet-div", BuildZNetSelect(zNets, selectedPort)));
      pageActions.Add(new FeaturePageAction("init_select", "#znet"));
      // The value is set only after the list is rendered and initialised, because the option with
      // that IP exists only once set_html has run.
      if (zNetSelected != null)
      {
        pageActions.Add(new FeaturePageAction("set_value", "#znet", zNetSelected.LocalIp));
      }
      
      // Set the adapter type
      pageActions.Add(new FeaturePageAction("set_value", "#adapter-type", _controller.Zigbee2MqttServer.GetAdapterType()));
      pageActions.Add(new FeaturePageAction("init_select", "#adapter-type"));

      // Each branch sets the connection type, fills or clears the network URL and decides which of
      // the serial, URL and Z-NET sections is visible.
      if (zNetSelected != null)
      {
        pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "znet"));
        pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));
        pageActions.Add(new FeaturePageAction("set_value", "#network-url", selectedPort));
        pageActions.Add(new FeaturePageAction("add_class", "#network-url-label", "active"));
        pageActions.Add(new FeaturePageAction("hide", "#serial-port-div"));
        pageActions.Add(new FeaturePageAction("show", "#network-url-div"));
        pageActions.Add(new FeaturePageAction("show", "#znet-div"));
      }
      else if (selectedPort?.Contains("://") ?? false)
      {
        // Network
        pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "network"));
        pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));
        pageActions.Add(new FeaturePageAction("set_value", "#network-url", selectedPort));
        pageActions.Add(new FeaturePageAction("add_class", "#network-url-label", "active"));
        pageActions.Add(new FeaturePageAction("hide", "#serial-port-div"));
        pageActions.Add(new FeaturePageAction("show", "#network-url-div"));
        pageActions.Add(new FeaturePageAction("hide", "#znet-div"));
      }
      else
      {
        // Serial Port
        pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "serial"));
        pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));
        // Serial mode clears the URL field, so a URL left in the field from an earlier network or
        // Z-NET setting is no longer shown.
        pageActions.Add(new FeaturePageAction("set_value", "#network-url", ""));
        pageActions.Add(new FeaturePageAction("show", "#serial-port-div"));
        pageActions.Add(new FeaturePageAction("hide", "#network-url-div"));
        pageActions.Add(new FeaturePageAction("hide", "#znet-div"));
      }

      return pageActions;
    }

    /// <summary>
    /// Renders the serial port select. The disabled placeholder is marked selected only when the
    /// saved port is not in the current list, for example when the setting is a network URL or the
    /// device is no longer listed; otherwise the matching port option is selected.
    /// </summary>
    private string BuildSerialPortSelect(string selectedPort)
    {
      StringBuilder html = new StringBuilder();

      List<string> serialPorts = Utils.GetSerialPorts();

      html.AppendLine("<select class='mdb-select md-form' id='serial-port'>");
      html.AppendLine("<option value='' disabled " + (serialPorts.Contains(selectedPort) ? "" : "selected") +
                     "> Select the serial port </option>");
      foreach (string port in serialPorts)
      {
        html.AppendLine("<option value ='" + port + "' " + (selectedPort == port ? "selected" : "") + "> " + port +
                       " </option>");
      }

      html.AppendLine("</select>");
      html.AppendLine("<label class='active'>Serial Port</label>");

      return html.ToString();
    }

    /// <summary>
    /// With a null or empty list this returns plain text instead of a select, so no #znet element
    /// exists on the page. Otherwise each option's value is the system's LocalIp and its label is
    /// its Machine name, under a disabled placeholder.
    /// </summary>
    private string BuildZNetSelect(List<HsSystem> zNets, string selectedPort)
    {
      StringBuilder html = new StringBuilder();
      if (zNets == null || zNets.Count == 0)
      {
        html.AppendLine("No Z-NET found on your local network.");
      }
      else
      {
        html.AppendLine("<select class='mdb-select md-form' id='znet'>");
        html.AppendLine("<option value='-1' disabled selected> Select the Z-NET </option>");
        foreach (var zNet in zNets)
        {
          html.AppendLine("<option value='" + zNet.LocalIp + "'> " + zNet.Machine + " </option>");
        }
        html.AppendLine("</select>");
        html.AppendLine("<label class='active'>Z-NET</label>");
      }

      return html.ToString();
    }

    private string GetZNetNetworkUrl(string ip)
    {
      string networkUrl = "tcp://" + ip + ":2003";
      try
      {
        Logger.LogDebug("Testing if there is a Zigbee Adapter on " + ip + ":2003");
        bool zNetVerified = Task.Run(async () => await Utils.IsZigbeeInterface(ip, 2003)).GetAwaiter().GetResult();
        if (!zNetVerified)
        {
          Logger.LogDebug("Test failed on port 2003, testing if there is a Zigbee Adapter on " + ip + ":2002");
          bool is2002 = Task.Run(async () => await Utils.IsZigbeeInterface(ip,2002)).GetAwaiter().GetResult();
          if (is2002)
          {
            Logger.LogDebug("Zigbee adapter detected on " + ip + ":2002");
            networkUrl = "tcp://" + ip + ":2002";
          }
          else
          {
            Logger.LogWarning("No Zigbee adapter detected on either " + ip + ":2002 or " + ip + ":2003");
          }
        }
        else
        {
          Logger.LogDebug("Zigbee adapter detected on " + ip + ":2003");
        }
      }
      catch (Exception ex)
      {
        // The exception is logged and not rethrown, so the caller still receives the default URL.
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
      }

      return networkUrl;
    }

    /// <summary>
    /// The request must carry znet-ip; otherwise the wrapper throws and the error appears as a
    /// warning popup. The probed URL is written into the network URL field, and its label is marked
    /// active.
    /// </summary>
    private JsonResponse OnZNetSelected(JsonRequest request)
    {
      var actionResponse = new PageActionResponse(request);

      var pageActions = new List<FeaturePageAction>();

      try
      {
        ZNetSelectedJsonRequest znetSelectedRequest = new ZNetSelectedJsonRequest(request);

        string networkUrl = GetZNetNetworkUrl(znetSelectedRequest.ZNetIp);

        pageActions.Add(new FeaturePageAction("set_value", "#network-url", networkUrl));
        pageActions.Add(new FeaturePageAction("add_class", "#network-url-label", "active"));
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
        pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
      }

      actionResponse.PageActions = pageActions;

      return actionResponse;
    }

    /// <summary>
    /// Load forces a full rebuild, while RefreshPage, the self-scheduling poll, sends actions only
    /// on a state change.
    /// </summary>
    private JsonResponse LoadPage(JsonRequest request)
    {
      return RefreshPageAux(request, true);
    }

    private JsonResponse RefreshPage(JsonRequest request)
    {
      return RefreshPageAux(request, false);
    }

    /// <summary>
    /// Builds both action sets when forced or when any of the three server flags differs from the
    /// snapshot; otherwise the response carries only the next callback.
    /// </summary>
    private JsonResponse RefreshPageAux(JsonRequest request, bool forceRefresh)
    {
      var actionResponse = new PageActionResponse(request);

      var pageActions = new List<FeaturePageAction>();

      try
      {
        if (forceRefresh || (_controller.Zigbee2MqttServer.IsInstalling != _z2mIsInstalling ||
                             _controller.Zigbee2MqttServer.IsStarting != _z2mIsStarting ||
                             _controller.Zigbee2MqttServer.IsRunning != _z2mIsRunning))
        {
          // Adapter actions go first: their set_html recreates the serial and Z-NET selects, and
          // the status actions that follow must reach the new elements to disable them.
          pageActions.AddRange(GetPageActionsForAdapterSettingsUpdate());
          pageActions.AddRange(GetPageActionsForStatusUpdate());
        }
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
        pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
      }
      finally
      {
        // This is added in finally so polling continues even after an exception. The callback
        // action carries a refresh-page request, and 500 is passed as the action's argument.
        var callbackRequest = new JsonRequest { Request = RefreshPageKey };
        pageActions.Add(new FeaturePageAction("callback", "500", callbackRequest.ToJson()));

        // The snapshot is taken on every call, forced or not, so the next poll compares against
        // the state this response reported.
        _z2mIsInstalling = _controller.Zigbee2MqttServer.IsInstalling;
        _z2mIsStarting = _controller.Zigbee2MqttServer.IsStarting;
        _z2mIsRunning = _controller.Zigbee2MqttServer.IsRunning;
      }

      actionResponse.PageActions = pageActions;

      return actionResponse;
    }

    private JsonResponse StartZ2M(JsonRequest request)
    {
      var actionResponse = new PageActionResponse(request);

      var pageActions = new List<FeaturePageAction>();

      try
      {
        // Start returns a bool that picks the popup. The status actions follow either way, so the
        // buttons reflect whatever state Start left behind.
        if (_controller.Zigbee2MqttServer.Start())
        {
          pageActions.Add(new FeaturePageAction("popsuccessmessage", "", "Zigbee2MQTT started successfully."));
        }
        else
        {
          pageActions.Add(new FeaturePageAction("popwarningmessage", "",
            "Failed to start Zigbee2MQTT. Check the logs for more information."));
        }

        pageActions.AddRange(GetPageActionsForStatusUpdate());
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
        pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
      }

      actionResponse.PageActions = pageActions;

      return actionResponse;
    }

    private JsonResponse StopZ2M(JsonRequest request)
    {
      var actionResponse = new PageActionResponse(request);

      var pageActions = new List<FeaturePageAction>();

      try
      {
        // Only status actions are returned; once the server is no longer busy, they re-enable the
        // adapter inputs and the save button.
        _controller.Zigbee2MqttServer.Stop();

        pageActions.AddRange(GetPageActionsForStatusUpdate());
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
        pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
      }

      actionResponse.PageActions = pageActions;

      return actionResponse;
    }

    private JsonResponse SaveSettings(JsonRequest request)
    {
      var actionResponse = new PageActionResponse(request);

      var pageActions = new List<FeaturePageAction>();

      try
      {
        SaveAdapterSettingsJsonRequest saveSettingsRequest = new SaveAdapterSettingsJsonRequest(request);

        // An empty field leaves that setting untouched, so saving with no port chosen keeps the
        // current port. The success popup follows regardless, and the rebuilt adapter inputs show
        // what was actually stored.
        if (saveSettingsRequest.SerialPort != "")
        {
          _controller.Zigbee2MqttServer.SetSerialPort(saveSettingsRequest.SerialPort);
        }

        if (saveSettingsRequest.AdapterType != "")
        {
          _controller.Zigbee2MqttServer.SetAdapterType(saveSettingsRequest.AdapterType);
        }

        pageActions.Add(new FeaturePageAction("popsuccessmessage", "", "Adapter Settings saved successfully."));

        pageActions.AddRange(GetPageActionsForAdapterSettingsUpdate());
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
        pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
      }

      actionResponse.PageActions = pageActions;

      return actionResponse;
    }

    private JsonResponse ExportData(JsonRequest request)
    {
      var actionResponse = new PageActionResponse(request);

      var pageActions = new List<FeaturePageAction>();

      try
      {
        // The archive is written before the download action is added, so if ZipData throws, the
        // user sees a warning and no download starts.
        _controller.Zigbee2MqttServer.ZipData(ExportFilePath);

        pageActions.Add(new FeaturePageAction("download_file", ExportFileUri, ExportFileName));
      }
      catch (Exception ex)
      {
        Logger.LogError(ex.Message);
        Logger.LogTrace(ex.ToString());
        pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
      }

      actionResponse.PageActions = pageActions;

      return actionResponse;
    }
  }

  #endregion
}
