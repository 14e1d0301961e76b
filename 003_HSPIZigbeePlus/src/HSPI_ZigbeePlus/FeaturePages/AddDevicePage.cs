/*
 * Drives a browser-side stepper wizard that pairs a new Zigbee device through the Zigbee2MQTT
 * client held by the shared Controller. Each request key registered in the constructor maps to one
 * handler, and each handler answers with a list of page actions for the page to carry out.
 * StartPairing resets the pairing state, opens joining and attaches two client event handlers that
 * record join and interview events and collect log lines in the background. GetLogs is then polled
 * by repeated callbacks. It renders the collected logs and, once a result or an abort is seen,
 * closes joining, detaches the handlers and moves the stepper. ConfigureDevice finishes the wizard
 * by naming the device.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using Zigbee2MqttNet.Events;
using Zigbee2MqttNet.Models;
using Zigbee2MqttNet.Models.Devices;

namespace HSPI_ZigbeePlus.FeaturePages
{
    class AddDevicePage : AbstractFeaturePage
    {
        public override string FileName { get; set; } = "add-device.html";

        public override string Title { get; set; } = "Add Zigbee Device";

        /// <summary>
        /// Server log entries gathered during pairing. LoggingEventHandler writes them as client
        /// events arrive and GetLogs reads them, so every access takes a lock on this list.
        /// </summary>
        private List<BridgeLogging> _logs = new List<BridgeLogging>();
        private Controller _controller = Controller.GetInstance();
        private const string LoadPageKey = "load-page";
        private const string StartPairingKey = "start-pairing";
        private const string AbortPairingKey = "abort-pairing";
        private const string GetPairingLogsKey = "get-logs";
        private const string ConfigureDeviceKey = "config-device";
        /// <summary>
        /// Pairing progress flags. DeviceEventEventHandler and AbortPairing set them, GetLogs reads
        /// them, and StartPairing resets all of them before each attempt.
        /// </summary>
        private bool _deviceJoined = false;
        private string _deviceIeeeAddress;
        private bool _deviceInterviewSuccessful = false;
        private bool _deviceInterviewFailed = false;
        private DeviceDefinition _deviceDefinition = null;
        private bool _abortPairing = false;

        public AddDevicePage() : base()
        {
            // Each key is the Request value the page sends. GetPairingLogsKey is also what the
            // handlers below send back in callback actions to keep polling.
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(StartPairingKey, StartPairing);
            RegisterRequestCallback(AbortPairingKey, AbortPairing);
            RegisterRequestCallback(GetPairingLogsKey, GetLogs);
            RegisterRequestCallback(ConfigureDeviceKey, ConfigureDevice);
        }

        /// <summary>
        /// Chooses between showing the wizard and showing an alert. The MQTT broker connection is
        /// checked first, then whether the Zigbee2MQTT bridge reports online, so a disconnected
        /// broker always yields the broker message rather than the offline one.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                if (_controller?.Zigbee2MqttClient?.IsConnected == true)
                {
                    if (_controller?.Zigbee2MqttClient?.IsBridgeOnline == true)
                    {
                        pageActions.Add(new FeaturePageAction("show", "#stepper-content", null));
                        pageActions.Add(new FeaturePageAction("set_text", "#step1-intro-text", $"Tap CONTINUE to start the process to add a Zigbee device."));
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("hide", "#stepper-content", null));
                        pageActions.Add(new FeaturePageAction("set_text", "#alert-message", "Zigbee2MQTT server is offline."));
                        pageActions.Add(new FeaturePageAction("show", "#alert-message", null));
                    }
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("hide", "#stepper-content", null));
                    pageActions.Add(new FeaturePageAction("set_text", "#alert-message", "Zigbee Plus Plugin is not connected to any MQTT broker."));
                    pageActions.Add(new FeaturePageAction("show", "#alert-message", null));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
            response.PageActions = pageActions;
            return response;
        }

        private JsonResponse StartPairing(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                // Clears the old logs and flags so a previous attempt's join or interview result
                // cannot end this attempt at once.
                lock (_logs)
                    _logs.Clear();
                _deviceIeeeAddress = "";
                _deviceJoined = false;
                _deviceInterviewSuccessful = false;
                _deviceInterviewFailed = false;
                _deviceDefinition = null;
                _abortPairing = false;
                // Opens the network for joining. GetLogs closes it again with PermitJoin(false,
                // -1) when pairing ends.
                _controller.Zigbee2MqttClient.PermitJoin(true, 240);
                // Removing before adding keeps exactly one subscription per handler, even when
                // pairing is started again before an earlier attempt detached them.
                _controller.Zigbee2MqttClient.DeviceEventEvent -= DeviceEventEventHandler;
                _controller.Zigbee2MqttClient.DeviceEventEvent += DeviceEventEventHandler;
                _controller.Zigbee2MqttClient.ServerLoggingEvent -= LoggingEventHandler;
                _controller.Zigbee2MqttClient.ServerLoggingEvent += LoggingEventHandler;
                pageActions.Add(new FeaturePageAction("set_html", "#step2-log-table-body", $"<tr><td>Starting...</td></tr>"));
                pageActions.Add(new FeaturePageAction("set_html", "#step5-log-table-body", $"<tr><td>Starting...</td></tr>"));
                pageActions.Add(new FeaturePageAction("show", "#step2-log", null));
                var callbackRequest = new JsonRequest() { Request = GetPairingLogsKey };
                // Queues the first GetLogs request. From then on each GetLogs reply schedules the
                // next one until pairing finishes.
                pageActions.Add(new FeaturePageAction("callback", "500", callbackRequest.ToJson()));
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                // On failure the stepper goes back a step so the user can retry from the intro.
                pageActions.Add(new FeaturePageAction("prev_step", "#process-stepper", null));
            }
            response.PageActions = pageActions;
            return response;
        }

        /// <summary>
        /// Records pairing progress from device events. A Joined event stores the device's IEEE
        /// address. Interview events count only when their address matches that stored one, so
        /// interviews of other devices are ignored. Before any join the stored address is empty,
        /// and a second Joined event replaces it. The status text must equal "successful" or
        /// "failed" exactly; any other status leaves the flags unchanged.
        /// </summary>
        private void DeviceEventEventHandler(object sender, DeviceEventEventArgs e)
        {
            try
            {
                if (e.Event.Type == EEventType.Joined)
                {
                    _deviceJoined = true;
                    _deviceIeeeAddress = e.Event.Data.IeeeAddress;
                }
                else if (e.Event.Type == EEventType.Interview && e.Event.Data.Status == "successful" && e.Event.Data.IeeeAddress == _deviceIeeeAddress)
                {
                    _deviceInterviewSuccessful = true;
                    _deviceDefinition = e.Event.Data.DeviceDefinition;
                }
                else if (e.Event.Type == EEventType.Interview && e.Event.Data.Status == "failed" && e.Event.Data.IeeeAddress == _deviceIeeeAddress)
                {
                    _deviceInterviewFailed = true;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Collects server log lines for display. Because of the != false tests, a null event,
        /// entry or message also returns early, as does any message starting with either MQTT
        /// publish prefix. Only the remaining non-null messages reach the list.
        /// </summary>
        private void LoggingEventHandler(object sender, ServerLoggingEventArgs e)
        {
            try
            {
                if (e?.LogEntry?.Message?.StartsWith("MQTT publish") != false)
                    return;
                if (e?.LogEntry?.Message?.StartsWith("z2m:mqtt: MQTT publish") != false)
                    return;
                lock (_logs)
                    _logs.Add(e.LogEntry);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Only raises a flag. Joining stays open and the handlers stay attached until the next
        /// GetLogs poll sees the flag and cleans up.
        /// </summary>
        private JsonResponse AbortPairing(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                _abortPairing = true;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("alert", "", ex.Message));
            }
            response.PageActions = pageActions;
            return response;
        }

        /// <summary>
        /// Polled handler that renders the logs and decides whether pairing is over. Outcomes are
        /// tested in the order success, interview failure, abort, so an abort is ignored once a
        /// join and an interview result have arrived. Only the last branch schedules another poll,
        /// so setting finishing also stops the polling loop.
        /// </summary>
        private JsonResponse GetLogs(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                var finishing = false;
                List<BridgeLogging> logsCopy;
                // Copying under the lock lets the HTML be built while new entries keep arriving
                // from the log handler.
                lock (_logs)
                    logsCopy = new List<BridgeLogging>(_logs);
                if (logsCopy.Count > 0)
                {
                    var logSb = new StringBuilder();
                    // The whole table is rebuilt from every entry on each poll. HtmlEncode makes
                    // the level and message text show as plain text in the cells.
                    foreach (var log in logsCopy)
                    {
                        logSb.AppendLine($"<tr><td>{WebUtility.HtmlEncode($"{log.Level}")}</td><td>{WebUtility.HtmlEncode(log.Message)}</td></tr>");
                    }
                    pageActions.Add(new FeaturePageAction("set_html", "#step2-log-table-body", logSb.ToString()));
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step2-log-table-body", null));
                    // The step 5 table gets the same rows, so the log is still visible on the
                    // result step.
                    pageActions.Add(new FeaturePageAction("set_html", "#step5-log-table-body", logSb.ToString()));
                }
                if (_deviceJoined && _deviceInterviewSuccessful)
                {
                    pageActions.Add(new FeaturePageAction("set_text", "#step3-summary-txt", $"Pairing process SUCCEEDED adding device {_deviceIeeeAddress}."));
                    // The default name falls back to the IEEE address unless both vendor and model
                    // are non-empty. For example, vendor "V" and model "M" give "V M", while a
                    // missing model keeps the address.
                    var defaultName = _deviceIeeeAddress;
                    if (!String.IsNullOrEmpty(_deviceDefinition?.Vendor))
                    {
                        if (!String.IsNullOrEmpty(_deviceDefinition?.Model))
                        {
                            defaultName = _deviceDefinition.Vendor + " " + _deviceDefinition.Model;
                        }
                    }
                    pageActions.Add(new FeaturePageAction("set_value", "#devicename-input", defaultName));
                    pageActions.Add(new FeaturePageAction("add_class", "#devicename-input-label", "active"));
                    pageActions.Add(new FeaturePageAction("set_value", "#device-ieee-address", _deviceIeeeAddress));
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper", null));
                    finishing = true;
                }
                else if (_deviceJoined && _deviceInterviewFailed)
                {
                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", $"Add process FAILED. Failed to interview device '{_deviceIeeeAddress}'. Please try again."));
                    // Jumps straight to step 5, skipping the naming step.
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                    finishing = true;
                }
                else if (_abortPairing)
                {
                    pageActions.Add(new FeaturePageAction("prev_step", "#process-stepper", null));
                    finishing = true;
                }
                else
                {
                    var callbackRequest = new JsonRequest() { Request = GetPairingLogsKey };
                    pageActions.Add(new CallbackPageAction(callbackRequest.ToJson(), 1000));
                }
                // Every ending closes joining and detaches both handlers, so later events no
                // longer change the flags.
                if (finishing)
                {
                    _controller.Zigbee2MqttClient.PermitJoin(false, -1);
                    _controller.Zigbee2MqttClient.DeviceEventEvent -= DeviceEventEventHandler;
                    _controller.Zigbee2MqttClient.ServerLoggingEvent -= LoggingEventHandler;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
            response.PageActions = pageActions;
            return response;
        }

        /// <summary>
        /// Applies the name and locations the user entered. The ConfigureDeviceJsonRequest
        /// constructor throws when a key is missing, which lands in the catch and shows the
        /// message. The device must already be in the controller's DeviceMappings under its IEEE
        /// address. The HomeSeer device is then created or updated, renamed from the mapping's
        /// FriendlyName to the combined name, and a poll is requested.
        /// </summary>
        private JsonResponse ConfigureDevice(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                var data = new ConfigureDeviceJsonRequest(request);
                if (_controller.DeviceMappings.ContainsKey(data.DeviceIeeeAddress))
                {
                    _controller.DeviceMappings[data.DeviceIeeeAddress].CreateUpdateHsDevice(true, data.DeviceName, data.DeviceLocation1, data.DeviceLocation2);
                    // Location2 comes first: "Upstairs", "Bedroom" and "Lamp" give "Upstairs
                    // Bedroom Lamp".
                    var fullName = data.DeviceLocation2 + " " + data.DeviceLocation1 + " " + data.DeviceName;
                    _controller.RenameDevice(_controller.DeviceMappings[data.DeviceIeeeAddress].FriendlyName, fullName);
                    _controller.PollDevice(data.DeviceIeeeAddress);
                    // Name and HsDeviceRef are read after CreateUpdateHsDevice, so the summary
                    // shows the values that call left on the mapping.
                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Add process SUCCEEDED, " + _controller.DeviceMappings[data.DeviceIeeeAddress].Name + $" ({_controller.DeviceMappings[data.DeviceIeeeAddress].HsDeviceRef}) has been created."));
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper", null));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", $"Could not find device definition for {data.DeviceIeeeAddress}"));
                    pageActions.Add(new FeaturePageAction("destroy_feedback", "#process-stepper", null));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                pageActions.Add(new FeaturePageAction("destroy_feedback", "#process-stepper", null));
            }
            response.PageActions = pageActions;
            return response;
        }
    }
}
