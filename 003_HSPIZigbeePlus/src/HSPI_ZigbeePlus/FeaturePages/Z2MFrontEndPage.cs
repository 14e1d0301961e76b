using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using NLog;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;

namespace HSPI_ZigbeePlus.FeaturePages
{
  /// <summary>
  /// Points the embedded iframe at the bridge's own web front-end.
  /// </summary>
  internal class Z2MFrontEndPage : AbstractFeaturePage
  {
    // Keys used for callbacks
    private const string LoadPageKey = "load-page";
    public override string FileName { get; set; } = "z2m-frontend.html";
    public override string Title { get; set; } = "Zigbee2MQTT Front-End";

    private Controller _controller = Controller.GetInstance();

    public Z2MFrontEndPage()
    {
      RegisterRequestCallback(LoadPageKey, LoadPage);
    }

    private JsonResponse LoadPage(JsonRequest request)
    {
      var actionResponse = new PageActionResponse(request);

      var pageActions = new List<FeaturePageAction>();

      try
      {
        LoadFrontendJsonRequest frontendRequest = new LoadFrontendJsonRequest(request);

        // Used when the bridge info has no front-end config yet or reports port 0.
        int port = 8080;
        // The browser's host name is the default, which fits a bridge on the same machine as the
        // controller.
        string ipAddress = frontendRequest.Hostname;
        string frontend = "";

        // Only use properties available if the Z2M Client is actually initialized
        if (_controller?.Zigbee2MqttClient?.BridgeInfo?.Config?.Frontend != null)
        {
          // Get the Port first (and use default if 0)
          if (_controller.Zigbee2MqttClient.BridgeInfo.Config.Frontend.Port > 0)
          {
            port = _controller.Zigbee2MqttClient.BridgeInfo.Config.Frontend.Port;
          }

          // Then get Frontend
          frontend = _controller.Zigbee2MqttClient.BridgeInfo.Config.Frontend.Package;
        }

        // If external then override IP
        if (_controller.Zigbee2MqttExternal && !string.IsNullOrEmpty(_controller.Zigbee2MqttIpAddress))
        {
          ipAddress = _controller.Zigbee2MqttIpAddress;
        }

        // Compute the frontend link
        string url = $@"http://{ipAddress}:{port}";
        if (!string.IsNullOrEmpty(_controller.Zigbee2MqttAuthToken))
        {
          url += $"?token={_controller.Zigbee2MqttAuthToken}";
        }

        // Update the iframe
        pageActions.Add(new FeaturePageAction("set_src_attr", "#z2m-frontend-iframe", url));
        
        // If Windfront, then use scrolling
        if (frontend == "zigbee2mqtt-windfront")
        {
          pageActions.Add(new FeaturePageAction("set_scrolling_attr", "#z2m-frontend-iframe", "yes"));
        }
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
}
