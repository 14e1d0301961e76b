using System.Collections.Generic;

using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.Jui.Views;

namespace HSPI_ZigbeePlus
{
  /// <summary>
  /// Entry point the plugin host loads. Every override only forwards to the Controller singleton,
  /// which holds the broker, the bridge client, the mappings, the pages and the settings.
  /// </summary>
  public class HSPI : AbstractPlugin
  {
    protected override string SettingsFileName
    {
      // The settings file name is owned by Controller, so the SDK and the controller read and
      // write the same INI file.
      get { return Controller.IniFile; }
    }

    private Controller Controller { get; set; }

    public override bool HasSettings
    {
      get { return true; }
    }

    /// <summary>
    /// Id must match Controller.PLUGIN_ID because page registration, the CONFIG_CHANGE callback and
    /// the devices' interface all use that constant.
    /// </summary>
    public override string Id { get; } = Controller.PLUGIN_ID;
    public override string Name { get; } = Controller.PLUGIN_NAME;

    public HSPI()
    {
      Controller = Controller.GetInstance();
    }

    protected override void Initialize()
    {
      // HS must be set before Init, which calls HS for INI reads and page registration.
      Controller.HS = HomeSeerSystem;
      Controller.Init();
    }

    protected override void OnShutdown()
    {
      Controller.Shutdown();
      // After shutdown Controller is null, so a second shutdown from Terminate is skipped.
      Controller = null;
    }

    protected override void OnSettingsLoad()
    {
      Settings = Controller.GetJuiSettingsPages();
    }

    protected override void OnSettingPageSave(Page pageDelta)
    {
      Controller.SaveJuiSettingsPage(pageDelta);
    }

    protected override bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView)
    {
      return true;
    }

    public override string GetJuiDeviceConfigPage(int deviceRef)
    {
      return Controller.GetJuiDeviceConfigPage(deviceRef);
    }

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
  }
}
