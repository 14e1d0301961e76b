/*
 * Serves as the plugin class that HomeSeer calls; every override and public helper forwards to the
 * shared Controller, which holds all state. The constructor fetches that instance and registers
 * the plugin's event action type. Initialize hands the HomeSeer system to the controller before
 * calling its Init, which depends on it. OnShutdown shuts the controller down and drops the
 * reference, so Terminate shuts it down only if OnShutdown has not already run.
 */
using System.Collections.Generic;

using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Features;
using HomeSeer.Jui.Views;

namespace HSPI_ZWavePlus
{
  public class HSPI : AbstractPlugin
  {
    /// <summary>
    /// Resolves to the controller's plugin INI file name.
    /// </summary>
    protected override string SettingsFileName
    {
      get { return Controller.IniFile; }
    }

    /// <summary>
    /// Set in the constructor and cleared in OnShutdown; Terminate checks it for null.
    /// </summary>
    private Controller Controller { get; set; }

    public override bool HasSettings
    {
      get { return false; }
    }
    public override bool SupportsConfigDevice
    {
      get { return true; }
    }

    public override string Id { get; } = Controller.PLUGIN_ID;
    public override string Name { get; } = Controller.PLUGIN_NAME;

    public HSPI()
    {
      Controller = Controller.GetInstance();
      ActionTypes.AddActionType(typeof(Events.ZWavePlusActionType));
    }

    protected override void Initialize()
    {
      // Must come before Init, which reads settings and registers pages through HS; the error
      // string Init returns is not used here.
      Controller.HS = HomeSeerSystem;
      Controller.Init();
    }

    protected override void OnShutdown()
    {
      Controller.Shutdown();
      Controller = null;
    }

    // Settings are handled by each NetworkController separately.
    protected override void OnSettingsLoad()
    {
    }
    protected override void OnSettingPageSave(Page pageDelta)
    {
    }
    /// <summary>
    /// Accepts every change by returning true.
    /// </summary>
    protected override bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView)
    {
      return true;
    }

    public override string GetJuiDeviceConfigPage(int deviceRef)
    {
      return Controller.GetDeviceConfigPage(deviceRef);
    }

    protected override bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef)
    {
      return Controller.OnDeviceConfigChange(deviceConfigPage, deviceRef);
    }

    /// <summary>
    /// Refreshes Status from the controller just before it is returned to HomeSeer.
    /// </summary>
    protected override void BeforeReturnStatus()
    {
      Status = Controller.GetPluginstatus();
    }

    public override void SetIOMulti(List<ControlEvent> controlEvents)
    {
      Controller.ControlDevices(controlEvents);
    }

    public override EPollResponse UpdateStatusNow(int devOrFeatRef)
    {
      return Controller.UpdateStatusNow(devOrFeatRef);
    }

    public override void HsEvent(HSEvent eventType, object[] parms)
    {
      Controller.HsEvent(eventType, parms);
    }

    public override string PostBackProc(string page, string data, string user, int userRights)
    {
      return Controller.PostBackProc(page, data, user, userRights);
    }

    public void Terminate()
    {
      if (Controller != null)
      {
        Controller.Shutdown();
      }
    }

    /// <summary>
    /// These helpers take a home ID and node ID rather than a device reference, and return -1 or
    /// false when either is unknown.
    /// </summary>
    public int GetConfigParameterValue(string homeId, int nodeId, int parameter)
    {
      return Controller.GetConfigParameterValue(homeId, nodeId, parameter);
    }

    public bool SetConfigParameterValue(string homeId, int nodeId, int parameter, int value)
    {
      return Controller.SetConfigParameterValue(homeId, nodeId, parameter, value);
    }

    public int PollConfigParameterValue(string homeId, int nodeId, int parameter)
    {
      return Controller.PollConfigParameterValue(homeId, nodeId, parameter);
    }

    public bool PingNode(string homeId, int nodeId)
    {
      return Controller.PingNode(homeId, nodeId);
    }
  }
}
