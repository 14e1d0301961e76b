/*
 * Drives a multi-step add-network wizard. The browser sends named requests, the constructor routes
 * each one to a handler, and each handler answers with a list of page actions for the client to
 * apply. LoadPage and ChangeInterfaceConnectionType rebuild the connection-settings fields, and
 * ImportSecurityKeys fills the key fields from the legacy plugin. AddNetwork starts the network
 * setup on a background task and tells the client to poll; GetStatus is that poll. GetStatus
 * renders the log lines collected by LogEventHandler and, once the task clears the running flag,
 * shows the result message and advances the stepper. The log list, running flag and result message
 * are instance state shared between the background task and the polling requests.
 */
using System;
using System.Collections.Generic;
using System.Text;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HomeSeer.PluginSdk.Logging;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// The page for adding a new network.
    /// </summary>
    public class AddNetworkPage : AbstractFeaturePage
    {
        /// <summary>
        /// These are the request names the client sends, each bound to one handler in the
        /// constructor. GetStatusKey is also written into callback payloads, so scheduled polls
        /// come back to GetStatus.
        /// </summary>
        private const string LoadPageKey = "load-page";
        private const string ChangeInterfaceConnectionTypeKey = "change-interface-connection-type";
        private const string AddNetworkKey = "add-network";
        private const string ImportSecurityKeysKey = "import-security-keys";
        private const string GetStatusKey = "get-status";

        public override string Title { get; set; } = "Add Network";
        public override string FileName { get; set; } = "add-network.html";

        /// <summary>
        /// A single static controller shared by every page instance, fetched once when the type is
        /// initialised.
        /// </summary>
        private static readonly Controller _controller = Controller.GetInstance();
        /// <summary>
        /// LogEventHandler adds to this list and GetStatus reads it. The additions, the clear and
        /// the copy all lock on this list object, which is never reassigned.
        /// </summary>
        private List<LogLine> _logs = new List<LogLine>();
        /// <summary>
        /// Set to true by AddNetwork just before the background task starts, and cleared in that
        /// task's finally block. GetStatus keeps scheduling polls while it is true.
        /// </summary>
        private bool _addNetworkRunning;
        /// <summary>
        /// Set to a failure message if the background add throws, so the summary step still shows text.
        /// </summary>
        private string _resultMsg = "";

        /// <summary>
        /// An immutable record of one message from the controller's log event. GetStatus uses its
        /// level to skip the row or to pick a row style.
        /// </summary>
        private class LogLine
        {
            public string Message { get; private set; }
            public ELogType Level { get; private set; }

            public LogLine(string message, ELogType level)
            {
                Message = message;
                Level = level;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AddNetworkPage"/> class.
        /// </summary>
        public AddNetworkPage()
        {
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(ChangeInterfaceConnectionTypeKey, ChangeInterfaceConnectionType);
            RegisterRequestCallback(ImportSecurityKeysKey, ImportSecurityKeys);
            RegisterRequestCallback(AddNetworkKey, AddNetwork);
            RegisterRequestCallback(GetStatusKey, GetStatus);
        }

        /// <summary>
        /// Resets the connection fields to the serial layout and reveals the stepper. A confirm
        /// dialog is added only when the controller reports a network that is not yet initialized.
        /// Any exception becomes a warning popup rather than a failed response.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            var pageResult = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                // update the interface connection type to serial
                pageActions.AddRange(GetPageActionsForInterfaceSettingsUpdate(EInterfaceConnectionType.SerialPort));
                pageActions.Add(new FeaturePageAction("show", "#stepper-content"));

                if (_controller.AtLeastOneNetworkNotInitialized())
                {
                    pageActions.Add(new FeaturePageAction("show_dialog", "#confirm-add"));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError($"{ex.Message}");
                Logger.LogTrace($"{ex}");
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageResult.PageActions = pageActions;
            return pageResult;
        }

        /// <summary>
        /// Wraps the request only to read the chosen connection type. Text that maps to Unknown
        /// lands in the default branch of GetPageActionsForInterfaceSettingsUpdate, the serial
        /// layout. A request without network-name throws in the wrapper and is shown as a warning.
        /// </summary>
        private JsonResponse ChangeInterfaceConnectionType(JsonRequest request)
        {
            var pageResult = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                var addRequest = new AddNetworkJsonRequest(request);
                pageActions.AddRange(
                    GetPageActionsForInterfaceSettingsUpdate(addRequest.GetInterfaceConnectionType()));
            }
            catch (Exception ex)
            {
                Logger.LogError($"{ex.Message}");
                Logger.LogTrace($"{ex}");
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageResult.PageActions = pageActions;
            return pageResult;
        }
        
        /// <summary>
        /// Reads four key strings from the legacy plugin. If all four are empty, the handler warns
        /// and returns without moving the stepper. Otherwise each non-empty string fills its field
        /// and adds the active class to that field's label, and the stepper jumps to step 5. The
        /// zWaveSecurityKeys value goes into the S0 field. The two long-range key fields are not
        /// filled here.
        /// </summary>
        private JsonResponse ImportSecurityKeys(JsonRequest request)
        {
            var pageResult = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                LegacyPlugin.GetLegacySecurityKeys(out var zWaveSecurityKeys, out var s2UnauthenticatedKeys, 
                    out var s2AuthenticatedKeys, out var s2AccessControlKeys);

                if (string.IsNullOrEmpty(zWaveSecurityKeys) && string.IsNullOrEmpty(s2UnauthenticatedKeys) &&
                    string.IsNullOrEmpty(s2AuthenticatedKeys) && string.IsNullOrEmpty(s2AccessControlKeys))
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", "Could not find any security " + 
                        "keys to import from the legacy Z-Wave plugin"));
                    pageResult.PageActions = pageActions;
                    return pageResult;
                }
                
                if (!string.IsNullOrEmpty(s2UnauthenticatedKeys))
                {
                    pageActions.Add(new FeaturePageAction("set_value", "#sec-key-s2un", s2UnauthenticatedKeys));
                    pageActions.Add(new FeaturePageAction("add_class", "#sec-key-s2un-label", "active"));
                }

                if (!string.IsNullOrEmpty(s2AuthenticatedKeys))
                {
                    pageActions.Add(new FeaturePageAction("set_value", "#sec-key-s2au", s2AuthenticatedKeys));
                    pageActions.Add(new FeaturePageAction("add_class", "#sec-key-s2au-label", "active"));
                }

                if (!string.IsNullOrEmpty(s2AccessControlKeys))
                {
                    pageActions.Add(new FeaturePageAction("set_value", "#sec-key-s2ac", s2AccessControlKeys));
                    pageActions.Add(new FeaturePageAction("add_class", "#sec-key-s2ac-label", "active"));
                }

                if (!string.IsNullOrEmpty(zWaveSecurityKeys))
                {
                    pageActions.Add(new FeaturePageAction("set_value", "#sec-key-s0", zWaveSecurityKeys));
                    pageActions.Add(new FeaturePageAction("add_class", "#sec-key-s0-label", "active"));
                }

                pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
            }
            catch (Exception ex)
            {
                Logger.LogError($"{ex.Message}");
                Logger.LogTrace($"{ex}");
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageResult.PageActions = pageActions;
            return pageResult;
        }

        /// <summary>
        /// Parses the request on the calling thread, so a missing network name fails before any
        /// task starts and shows as a warning. The response advances the stepper and schedules the
        /// first GetStatus callback with the value 1000. The background task does the real work: it
        /// creates the controller, attaches the log handler, configures an external connection or a
        /// local install, then starts the controller and records the result message.
        /// </summary>
        private JsonResponse AddNetwork(JsonRequest request)
        {
            var pageResult = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                var addRequest = new AddNetworkJsonRequest(request);

                // The install or connect can run long, so it runs in the background. This request
                // returns at once, and progress is read by GetStatus polls.
                // Set before the task starts, so a poll that arrives before the task runs still
                // sees "running".
                _addNetworkRunning = true;
                System.Threading.Tasks.Task.Run(() =>
                {
                    Action detachLog = null;
                    try
                    {
                        // Lines and the message from an earlier attempt are cleared when each run
                        // starts, so the polls show only this attempt.
                        lock (_logs) { _logs.Clear(); }
                        _resultMsg = "";

                        var networkName = addRequest.NetworkName;

                        // A null result means the network controller was not created; that path
                        // only sets the failure message.
                        var newController = _controller.AddNetworkController(networkName);

                        if (newController != null)
                        {
                            // Removing the handler before adding it ensures it is attached once,
                            // even if this controller already had it; a second copy would record
                            // each log line twice.
                            newController.LogListener -= LogEventHandler;
                            newController.LogListener += LogEventHandler;
                            // Captured so the finally block can still detach the handler when
                            // Init, Start or the port parsing throws.
                            detachLog = () => { newController.LogListener -= LogEventHandler; };

                            // The flag is set before Init and read again afterwards to pick the
                            // external or local branch. Text that is not a boolean throws here and
                            // reaches the catch below.
                            newController.ZWaveJsExternal = addRequest.IsExternal();

                            newController.Init();

                            if (newController.ZWaveJsExternal)
                            {
                                newController.ZWaveJsIpAddress = addRequest.IpAddress;
                                // Throws if a port is missing text or not numeric. The catch below
                                // then logs it and sets a failure message.
                                newController.ZWaveJsWsPort = addRequest.GetWsPort();
                                newController.ZWaveJsUiPort = addRequest.GetUiPort();
                            }
                            else
                            {
                                // For a locally hosted Z-Wave JS, the connection type, serial port
                                // and all six security-key strings are passed to the UI component
                                // before Start. Any key the form left absent is passed along as
                                // Get returned it.
                                newController.ZWaveJsUi.InterfaceConnectionType = addRequest.GetInterfaceConnectionType();
                                newController.ZWaveJsUi.SetSerialPort(addRequest.SerialPort);
                                newController.ZWaveJsUi.SetSecurityKeys(addRequest.SecKeyS2Unauthenticated,
                                    addRequest.SecKeyS2Authenticated, addRequest.SecKeyS2AccessControl,
                                    addRequest.SecKeyS0, addRequest.SecKeyLRS2Authenticated,
                                    addRequest.SecKeyLRS2AccessControl);
                            }

                            // Start's boolean result chooses between the success and failure
                            // messages. Each message has one wording for an external connection
                            // and another for a local install.
                            if (newController.Start(true, false))
                            {
                                if (newController.ZWaveJsExternal)
                                {
                                    _resultMsg = $"Successfully connected to Z-Wave JS for {networkName}";
                                }
                                else
                                {
                                    _resultMsg =
                                        $"Z-Wave JS Network was successfully installed, configured and started for " +
                                        $"{networkName}";
                                }
                            }
                            else
                            {
                                if (newController.ZWaveJsExternal)
                                {
                                    _resultMsg = $"Failed to connect to Z-Wave JS for {networkName}. Check the logs " +
                                                 "for more information.";
                                }
                                else
                                {
                                    _resultMsg = $"Failed to initialize Z-Wave JS for {networkName}. Check the " +
                                                 "logs for more information.";
                                }
                            }

                            // Detached here on a normal finish, and again in the finally block if
                            // Start or Init throws.
                            newController.LogListener -= LogEventHandler;
                        }
                        else
                        {
                            _resultMsg = "Failed to add a new Z-Wave JS Network. Check the logs for more information.";
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any exception inside the task is logged and replaced with a generic
                        // failure text, so the summary step still has a message once the flag
                        // clears.
                        Logger.LogError(ex.Message);
                        Logger.LogDebug(ex.ToString());
                        _resultMsg = "Failed to add a new Z-Wave JS Network. Check the logs for more information.";
                    }
                    finally
                    {
                        // Null when no controller was created. Removing a handler that was already
                        // removed on the normal path has no effect, so detaching twice is
                        // harmless.
                        detachLog?.Invoke();
                        // Cleared last, after the result message is set, so the first poll that
                        // sees false also sees the final message.
                        _addNetworkRunning = false;
                    }
                });

                // Moves the client to the progress step while the task may still be running.
                pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));

                var callbackData = new JsonRequest
                {
                    Request = GetStatusKey,
                };
                // The first poll is scheduled with a generic "callback" action. Later polls from
                // GetStatus use CallbackPageAction with the same payload and the same 1000.
                pageActions.Add(new FeaturePageAction("callback", "1000", callbackData.ToJson()));
            }
            catch (Exception ex)
            {
                Logger.LogError($"{ex.Message}");
                Logger.LogTrace($"{ex}");
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageResult.PageActions = pageActions;

            return pageResult;
        }

        /// <summary>
        /// Each call re-renders the whole log table from a copy of the list. Trace lines are
        /// skipped, Error rows get text-danger, Warning rows get text-warning, and the table is
        /// then scrolled to the bottom. While the task runs, the call schedules another GetStatus
        /// callback. Once the task has finished, it writes the result message to the summary and
        /// advances the stepper one step, which ends the polling chain.
        /// </summary>
        private JsonResponse GetStatus(JsonRequest request)
        {
            var pageResult = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                if (_logs.Count > 0)
                {
                    var html = new StringBuilder();

                    List<LogLine> logCopy;
                    // The copy is taken under the lock and iterated outside it, so the log handler
                    // can keep adding lines while the HTML is built.
                    lock (_logs) { logCopy = new List<LogLine>(_logs); }
                    foreach (var log in logCopy)
                    {
                        if (log.Level == ELogType.Trace)
                        {
                            continue;
                        }

                        if (log.Level == ELogType.Error)
                        {
                            html.AppendLine($"<tr><td class=\"text-danger\">{log.Message}</td></tr>");
                        }
                        else if (log.Level == ELogType.Warning)
                        {
                            html.AppendLine($"<tr><td class=\"text-warning\">{log.Message}</td></tr>");
                        }
                        else
                        {
                            html.AppendLine($"<tr><td>{log.Message}</td></tr>");
                        }
                    }

                    pageActions.Add(new FeaturePageAction("set_html", "tbody.function-log", html.ToString()));
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step6-log-table-body"));
                }

                // The flag is read after the log rows are built, so the final poll also includes
                // lines written just before the task finished.
                if (!_addNetworkRunning)
                {
                    pageActions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", _resultMsg));
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                }
                else
                {
                    var callbackData = new JsonRequest
                    {
                        Request = GetStatusKey,
                    };
                    pageActions.Add(new CallbackPageAction(callbackData.ToJson(), 1000));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError($"{ex.Message}");
                Logger.LogTrace($"{ex}");
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageResult.PageActions = pageActions;
            return pageResult;
        }

        /// <summary>
        /// Runs on whichever thread the controller raises its log event. The lock orders each
        /// addition against the task's clear and GetStatus's copy.
        /// </summary>
        private void LogEventHandler(string message, ELogType level)
        {
            try
            {
                lock (_logs) { _logs.Add(new LogLine(message, level)); }
            }
            catch (Exception ex)
            {
                Logger.LogError($"{ex.Message}");
                Logger.LogDebug($"{ex}");
            }
        }

        /// <summary>
        /// Builds the actions that switch the connection form to one type. ZNet fills a Z-NET
        /// picker and makes the URL field read-only. Network makes the URL field editable. Internal
        /// shows a disabled serial select with a fixed port. Every other value, including
        /// SerialPort and Unknown, lists the detected serial ports. Each branch sets the visibility
        /// of all three containers, so no field left from an earlier type stays shown.
        /// </summary>
        private List<FeaturePageAction> GetPageActionsForInterfaceSettingsUpdate(
            EInterfaceConnectionType ifaceConType)
        {
            var pageActions = new List<FeaturePageAction>();

            switch (ifaceConType)
            {
                case EInterfaceConnectionType.ZNet:
                    // The select HTML is inserted before init_select, so the #znet element exists
                    // when it is initialised. When no Z-NET is found, only plain text is inserted.
                    pageActions.Add(new FeaturePageAction("set_html", "#znet-div", BuildZNetSelect()));
                    pageActions.Add(new FeaturePageAction("init_select", "#znet"));
                    
                    pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "znet"));
                    pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));

                    // The URL field is emptied in every branch, so a value entered for another
                    // connection type does not carry over.
                    pageActions.Add(new FeaturePageAction("set_value", "#network-url", ""));
                    pageActions.Add(new FeaturePageAction("add_prop", "#network-url", "readonly"));
                    pageActions.Add(new FeaturePageAction("add_class", "#network-url-label", "active"));

                    pageActions.Add(new FeaturePageAction("hide", "#serial-port-div"));
                    pageActions.Add(new FeaturePageAction("show", "#network-url-div"));
                    pageActions.Add(new FeaturePageAction("show", "#znet-div"));
                    break;
                case EInterfaceConnectionType.Network:
                    pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "network"));
                    pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));

                    pageActions.Add(new FeaturePageAction("set_value", "#network-url", ""));
                    // Undoes the readonly property that the ZNet branch may have added earlier.
                    pageActions.Add(new FeaturePageAction("remove_prop", "#network-url", "readonly"));
                    pageActions.Add(new FeaturePageAction("add_class", "#network-url-label", "active"));

                    pageActions.Add(new FeaturePageAction("hide", "#serial-port-div"));
                    pageActions.Add(new FeaturePageAction("show", "#network-url-div"));
                    pageActions.Add(new FeaturePageAction("hide", "#znet-div"));
                    break;
                case EInterfaceConnectionType.Internal:
                    pageActions.Add(new FeaturePageAction("set_html", "#serial-port-div",
                        BuildSerialPortSelectForInternalInterface()));
                    pageActions.Add(new FeaturePageAction("init_select", "#serial-port"));

                    pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "internal"));
                    pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));

                    pageActions.Add(new FeaturePageAction("set_value", "#network-url", ""));

                    pageActions.Add(new FeaturePageAction("show", "#serial-port-div"));
                    pageActions.Add(new FeaturePageAction("hide", "#network-url-div"));
                    pageActions.Add(new FeaturePageAction("hide", "#znet-div"));
                    break;
                default:
                    pageActions.Add(new FeaturePageAction("set_html", "#serial-port-div", BuildSerialPortSelect()));
                    pageActions.Add(new FeaturePageAction("init_select", "#serial-port"));

                    pageActions.Add(new FeaturePageAction("set_value", "#connection-type", "serial"));
                    pageActions.Add(new FeaturePageAction("init_select", "#connection-type"));

                    pageActions.Add(new FeaturePageAction("set_value", "#network-url", ""));

                    pageActions.Add(new FeaturePageAction("show", "#serial-port-div"));
                    pageActions.Add(new FeaturePageAction("hide", "#network-url-div"));
                    pageActions.Add(new FeaturePageAction("hide", "#znet-div"));
                    break;
            }

            return pageActions;
        }

        /// <summary>
        /// The first option has value -1 and is disabled and preselected, so the user must pick a
        /// real port. Each detected port becomes an option whose value and label are both the port
        /// name.
        /// </summary>
        private static string BuildSerialPortSelect()
        {
            var htmlSelect = new StringBuilder();
            var serialPorts = Utils.GetSerialPorts();
            
            htmlSelect.AppendLine("<select class='mdb-select md-form' id='serial-port'>");
            htmlSelect.AppendLine("<option value='-1' disabled selected> Select the serial port </option>");

            foreach (var port in serialPorts)
            {
                htmlSelect.AppendLine($"<option value ='{port}'> {port} </option>");
            }

            htmlSelect.AppendLine("</select>");
            htmlSelect.AppendLine("<label class='active'>Serial Port</label>");
            return htmlSelect.ToString();
        }

        /// <summary>
        /// Disabled, with one preselected option. On Windows that option has value -1 and states
        /// that no internal interface is available. On a Banana Pi board it is /dev/ttyS2, and on
        /// any other system it is /dev/ttyAMA0.
        /// </summary>
        private static string BuildSerialPortSelectForInternalInterface()
        {
            var htmlSelect = new StringBuilder();

            htmlSelect.AppendLine("<select class='mdb-select md-form' id='serial-port' disabled>");

            if (Utils.IsRunningOnWindows())
            {
                htmlSelect.AppendLine("<option value='-1' selected> No internal interface available </option>");
            }
            else if (Utils.IsRunningOnBananaPiBoard())
            {
                htmlSelect.AppendLine("<option value='/dev/ttyS2' selected> /dev/ttyS2 </option>");
            }
            else
            {
                htmlSelect.AppendLine("<option value='/dev/ttyAMA0' selected> /dev/ttyAMA0 </option>");
            }

            htmlSelect.AppendLine("</select>");
            htmlSelect.AppendLine("<label class='active'>Serial Port</label>");
            return htmlSelect.ToString();
        }

        private static string BuildZNetSelect()
        {
            var htmlSelect = new StringBuilder();
            var zNetSystems = FindHsSystems.GetZNetSystems();

            if (zNetSystems == null || zNetSystems.Count == 0)
            {
                htmlSelect.AppendLine("No Z-NET found on your local network.");
                return htmlSelect.ToString();
            }

            htmlSelect.AppendLine("<select class='mdb-select md-form' id='znet'>");
            htmlSelect.AppendLine("<option value='' disabled selected> Select the Z-NET </option>");

            foreach (var zNet in zNetSystems)
            {
                string option = $"tcp://{zNet.LocalIp}:{Controller.ZNetZWavePort}";
                htmlSelect.AppendLine($"<option value ='{option}'> {zNet.Machine} </option>");
            }
            
            htmlSelect.AppendLine("</select>");
            htmlSelect.AppendLine("<label class='active'>Z-NET</label>");
            return htmlSelect.ToString();
        }
    }
}
