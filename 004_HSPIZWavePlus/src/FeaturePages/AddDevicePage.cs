/*
 * Runs the web page through which a user adds a Z-Wave device to a network, moving the page's
 * process stepper from choosing a network to a final summary. Each page request is routed by key
 * to a handler that returns a list of page actions. StartInclude or SmartStartInclude clears the
 * shared per-inclusion fields, selects the network controller and subscribes to its inclusion and
 * device-mapping events. Those event handlers add lines to a shared log list and set flags, and
 * GetStatus, which the page polls about every two seconds, turns the flags into the next actions:
 * the log, a security-class or DSK dialog, an abort or failure summary, or the configure step. The
 * grant and DSK callbacks block the Z-Wave client's thread for up to 120 seconds until
 * SecurityClassesGranted or DskSubmitted clears the matching prompt flag. ConfigureDevice then
 * creates the HomeSeer device, and Abort removes a smart start provisioning entry and stops a
 * running inclusion.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWavePlus.DeviceMappings;
using ZWaveJS.NET;
using ZWaveJS.NET.Enums;
using Timer = System.Timers.Timer;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// One instance holds the state of a single inclusion at a time, so two inclusions started from
    /// this page share and overwrite the same fields.
    /// </summary>
    public class AddDevicePage : AbstractFeaturePage
    {
        public AddDevicePage()
        {
            // Each key must match the request name the page sends; the page sends the
            // get-include-status key again through the callback actions this class returns, which
            // keeps the polling going.
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(StartIncludeKey, StartInclude);
            RegisterRequestCallback(SmartStartIncludeKey, SmartStartInclude);
            RegisterRequestCallback(AbortIncludeKey, Abort);
            RegisterRequestCallback(GetIncludeStatusKey, GetStatus);
            RegisterRequestCallback(SecurityClassesGrantedKey, SecurityClassesGranted);
            RegisterRequestCallback(DskSubmittedKey, DskSubmitted);
            RegisterRequestCallback(ConfigureDeviceKey, ConfigureDevice);
        }
        public override string Title { get; set; } = "Add Device";

        public override string FileName { get; set; } = "add-device.html";

        /// <summary>
        /// Filled under a lock by event handlers and request handlers, cleared when an inclusion
        /// starts, and sent in full as table rows on each GetStatus poll.
        /// </summary>
        private List<string> _logs = new List<string>();
        /// <summary>
        /// Starts true and is set false only when an inclusion starts; once it is true again,
        /// GetStatus stops polling and ends the inclusion steps.
        /// </summary>
        private bool _deviceMappingReady = true;
        /// <summary>
        /// Set and cleared by the controller's InclusionStarted and InclusionStopped events; Abort
        /// reads it to decide whether StopInclusion must be called.
        /// </summary>
        private bool _inclusionProcessRunning = false;
        /// <summary>
        /// Tells InclusionStoppedEventHandler that the stop came from Abort, so it marks the
        /// inclusion aborted at once instead of starting the 15 second check.
        /// </summary>
        private bool _abortRequestSent = false;
        /// <summary>
        /// One of GetStatus's end states: when set, and no device mapping is ready, the page shows
        /// the ABORTED summary.
        /// </summary>
        private bool _aborted = false;
        private DeviceMapping _addedDeviceMapping = null;
        /// <summary>
        /// True while GrantSecurityClassesEventHandler is blocked waiting; GetStatus shows the
        /// security dialog while it is set.
        /// </summary>
        private bool _promptForSecurityClassesGrant = false;
        /// <summary>
        /// True while ValidateDskAndEnterPinEventHandler is blocked waiting; GetStatus shows the
        /// DSK dialog while it is set.
        /// </summary>
        private bool _promptForDsk = false;
        /// <summary>
        /// Holds the DSK typed in for smart start, or the one the client passes to the DSK
        /// callback; when it is not empty, the post-stop timer does not declare an abort.
        /// </summary>
        private string _dsk = "";
        /// <summary>
        /// Returned to the client as the PIN once the DSK prompt ends, either from the page's
        /// answer or, after a timeout, as set when the inclusion started.
        /// </summary>
        private string _pin = "";
        private bool _nodeFound = false;
        private bool _nodeAdded = false;
        private bool _smartStart = false;
        private InclusionGrant _secClassesRequested = null;
        private InclusionGrant _secClassesGranted = null;
        /// <summary>
        /// Network chosen by the last start request; event subscriptions, ConfigureDevice and Abort
        /// all work on it.
        /// </summary>
        private NetworkController _network = null;
        private static Controller _controller = Controller.GetInstance();
        private const string LoadPageKey = "load-page";
        private const string SmartStartIncludeKey = "smart-start-include";
        private const string StartIncludeKey = "start-include";
        private const string AbortIncludeKey = "abort-include";
        private const string GetIncludeStatusKey = "get-include-status";
        private const string ConfigureDeviceKey = "config-device";
        private const string SecurityClassesGrantedKey = "security-classes-granted";
        private const string DskSubmittedKey = "dsk-submitted";
        /// <summary>
        /// With two or more networks the disabled "-1" placeholder is selected, so the user must
        /// choose; with exactly one, that network's option is selected instead. Example: one
        /// network with Id 3 gives an unselected placeholder plus option value 3 selected.
        /// </summary>
        private string BuildHtmlNetworkList()
        {
            var res = new StringBuilder();
            var count = _controller.EnabledNetworkControllers.Count();
            res.AppendLine("<select class='mdb-select md-form' id='network-sl' required>");
            res.AppendLine($"<option value='-1' disabled {(count > 1 ? "selected" : "")}>Select Network</option>");
            foreach (var network in _controller.EnabledNetworkControllers)
            {
                res.AppendLine($"<option value='{network.Id}' {(count == 1 ? "selected" : "")}>{network.FriendlyName}</option>");
            }
            res.AppendLine("</select>");
            return res.ToString();
        }
        /// <summary>
        /// Builds the first step: with no enabled network the stepper is hidden and a link to the
        /// Add Network page is shown; otherwise the network select list is filled and initialised.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                if (_controller.EnabledNetworkControllers.Count() == 0)
                {
                    pageActions.Add(new FeaturePageAction("hide", "#stepper-content", null));
                    pageActions.Add(new FeaturePageAction("set_html", "#alert-message", "No Z-Wave network has been configured. Got to the <a href='/ZWavePlus/add-network.html'>Add Network page</a> to add one"));
                    pageActions.Add(new FeaturePageAction("show", "#alert-message", null));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("set_html", "#network-list", BuildHtmlNetworkList()));
                    pageActions.Add(new FeaturePageAction("init_select", "#network-sl", null));
                    pageActions.Add(new FeaturePageAction("show", "#stepper-content", null));
                    pageActions.Add(new FeaturePageAction("set_text", "#step1-intro-text", "Choose a network and an inclusion strategy then tap CONTINUE to start the process to include a Z-Wave device."));
                }
                
            }
            catch (Exception ex)
            {
                // Any exception is logged and shown to the user as a warning popup rather than
                // failing the request; the other request handlers below do the same.
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
            response.PageActions = pageActions;
            return response;
        }
        /// <summary>
        /// Subscribes this page to the chosen network's inclusion events and to its
        /// DeviceMappingAdded event; the handlers only record what happened for GetStatus to
        /// report.
        /// </summary>
        private void AddEventHandlers()
        {
            if (_network != null)
            {
                _network.ZWaveJsClient.Controller.InclusionStarted += InclusionStartedEventHandler;
                _network.ZWaveJsClient.Controller.InclusionStopped += InclusionStoppedEventHandler;
                _network.ZWaveJsClient.Controller.NodeFound += NodeFoundEventHandler;
                _network.ZWaveJsClient.Controller.NodeAdded += NodeAddedEventHandler;
                _network.DeviceMappingAdded += DeviceMappingAddedEventHandler;
            }
        }
        /// <summary>
        /// Removing a handler that was never subscribed has no effect on a C# event, so this is
        /// safe to call before AddEventHandlers or after a failed start.
        /// </summary>
        private void RemoveEventHandlers()
        {
            if(_network != null)
            {
                _network.ZWaveJsClient.Controller.InclusionStarted -= InclusionStartedEventHandler;
                _network.ZWaveJsClient.Controller.InclusionStopped -= InclusionStoppedEventHandler;
                _network.ZWaveJsClient.Controller.NodeFound -= NodeFoundEventHandler;
                _network.ZWaveJsClient.Controller.NodeAdded -= NodeAddedEventHandler;
                _network.DeviceMappingAdded -= DeviceMappingAddedEventHandler;
            }
            
        }
        /// <summary>
        /// Starts a classic inclusion on the network named in the request with the chosen strategy,
        /// then hands control to the GetStatus polling loop.
        /// </summary>
        private JsonResponse StartInclude(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                // Every per-inclusion field is reset so that flags, the DSK, the PIN or the
                // mapping from an earlier attempt cannot steer GetStatus in this one.
                lock (_logs) _logs.Clear();
                _abortRequestSent = false;
                _inclusionProcessRunning = false;
                _aborted = false;
                // Set false so that GetStatus keeps polling until DeviceMappingReadyEventHandler
                // reports the new mapping as ready.
                _deviceMappingReady = false;
                _addedDeviceMapping = null;
                _promptForDsk = false;
                _nodeFound = false;
                _nodeAdded = false;
                _promptForSecurityClassesGrant = false;
                _pin = "";
                _dsk = "";
                _smartStart = false;
                _secClassesRequested = null;
                _secClassesGranted = null;
                var req = new StartIncludeJsonRequest(request);
                _network = _controller.GetNetworkControllerByNetworkId(req.NetworkId);
                // Any missing link in the chain from network to client to controller counts as not
                // connected and jumps straight to the summary step 5.
                if (_network?.ZWaveJsClient?.Controller != null)
                {
                    // Removing before adding keeps a repeated start on the same network from
                    // subscribing each handler twice.
                    RemoveEventHandlers();
                    AddEventHandlers();
                    // The client calls these during inclusion; the grant and DSK callbacks block
                    // until the page answers, while the abort callback only sets a flag.
                    var callbacks = new InclusionUserCallbacks()
                    {
                        validateDSKAndEnterPIN = ValidateDskAndEnterPinEventHandler,
                        grantSecurityClasses = GrantSecurityClassesEventHandler,
                        abort = AbortEventHanlder
                    };
                    var options = new InclusionOptions()
                    {
                        strategy = req.GetInclusionStrategy(),
                        userCallbacks = callbacks
                    };
                    // Blocks the request until the controller answers; the handlers subscribed
                    // above may already start firing before this returns.
                    var result = Task.Run(async () => { return await _network.ZWaveJsClient.Controller.BeginInclusion(options); }).GetAwaiter().GetResult();
                    if (!result.Success)
                    {
                        // A failed start leaves nothing to watch, so the subscriptions are dropped
                        // and the page jumps to the summary.
                        RemoveEventHandlers();
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Include process did not start for an unknown reason. Please try again. " + result.Message));
                        pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("show", "#step2-log", null));
                        var jsonReq = new JsonRequest() { Request = GetIncludeStatusKey };
                        // Asks the page to send the get-include-status request back, which starts
                        // the GetStatus polling loop.
                        pageActions.Add(new FeaturePageAction("callback", "2000", jsonReq.ToJson()));
                    }
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Can't add device because the plugin is not connected to the Z-Wave JS Server."));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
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
        /// Registers the DSK as a smart start provisioning entry instead of starting inclusion
        /// directly, then polls GetStatus while the device announces itself and the controller adds
        /// it.
        /// </summary>
        private JsonResponse SmartStartInclude(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                lock (_logs) _logs.Clear();
                _abortRequestSent = false;
                _inclusionProcessRunning = false;
                _aborted = false;
                _deviceMappingReady = false;
                _addedDeviceMapping = null;
                _promptForDsk = false;
                _nodeFound = false;
                _nodeAdded = false;
                _promptForSecurityClassesGrant = false;
                _pin = "";
                _dsk = "";
                _secClassesRequested = null;
                _secClassesGranted = null;
                _smartStart = true;
                var req = new StartIncludeJsonRequest(request);
                _network = _controller.GetNetworkControllerByNetworkId(req.NetworkId);
                if (_network?.ZWaveJsClient?.Controller != null)
                {
                    var strategy = req.GetInclusionStrategy();
                    // Smart start has no insecure option, so this strategy is refused before any
                    // handler is subscribed.
                    if (strategy == InclusionStrategy.Insecure)
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Cannot add device with no encryption when using smart start."));
                        pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                    }
                    else
                    {
                        RemoveEventHandlers();
                        AddEventHandlers();
                        SecurityClass[] securityClasses;
                        // Maps the strategy to the classes the entry allows: S0 gives only
                        // S0_Legacy, S2 gives the three S2 classes, and any other strategy gives
                        // all four.
                        switch(strategy)
                        {
                            case InclusionStrategy.SecurityS0:
                                securityClasses = new[]
                                {
                                    SecurityClass.S0_Legacy
                                };
                                break;
                            case InclusionStrategy.SecurityS2:
                                securityClasses = new[]
                                {
                                    SecurityClass.S2_Authenticated,
                                    SecurityClass.S2_Unauthenticated,
                                    SecurityClass.S2_AccessControl
                                };
                                break;
                            default:
                                securityClasses = new[]
                                {
                                    SecurityClass.S0_Legacy,
                                    SecurityClass.S2_Authenticated,
                                    SecurityClass.S2_Unauthenticated,
                                    SecurityClass.S2_AccessControl
                                };
                                break;
                        }
                        // Kept so Abort can remove this provisioning entry and so the post-stop
                        // timer treats the inclusion as still active.
                        _dsk = req.Dsk;
                        var provisioningEntry = new SmartStartProvisioningEntry(req.Dsk, securityClasses, req.GetProtocol(), ProvisioningEntryStatus.Active);
                        var result = Task.Run(async () => { return await _network.ZWaveJsClient.Controller.ProvisionSmartStartNode(provisioningEntry); }).GetAwaiter().GetResult();
                        if (!result.Success)
                        {
                            RemoveEventHandlers();
                            pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Include process did not start for an unknown reason. Please try again. " + result.Message));
                            pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                        }
                        else
                        {
                            lock (_logs) _logs.Add("Waiting for device to announce itself.");
                            // Moves the stepper to step 2 from here, as smart start has no
                            // separate prompt before waiting for the device.
                            pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "2"));
                            pageActions.Add(new FeaturePageAction("show", "#step2-log", null));
                            var jsonReq = new JsonRequest() { Request = GetIncludeStatusKey };
                            pageActions.Add(new FeaturePageAction("callback", "2000", jsonReq.ToJson()));
                        }
                    }
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Can't add device because the plugin is not connected to the Z-Wave JS Server."));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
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
        /// Called by the client through the inclusion callbacks; it only sets the flag, and the
        /// next GetStatus poll shows the ABORTED summary.
        /// </summary>
        private void AbortEventHanlder()
        {
            try
            {
                lock (_logs) _logs.Add("Inclusion process aborted.");
                _aborted = true;
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        /// <summary>
        /// The user is asked, through GetStatus, which of the requested security classes to grant.
        /// If no answer arrives in time, the requested classes are granted. Both fields are
        /// recorded so GetStatus and SecurityClassesGranted can use them.
        /// </summary>
        private InclusionGrant GrantSecurityClassesEventHandler(InclusionGrant requested)
        {
            try
            {
                _secClassesRequested = requested;
                // The requested classes are stored as the grant before the prompt flag is raised,
                // so both the page dialog and the returned value start from the request.
                _secClassesGranted = requested;
                _promptForSecurityClassesGrant = true;
                var time = DateTime.Now;
                // Checks every 100 ms until the flag is cleared by SecurityClassesGranted or by
                // GetStatus on abort, or 120 seconds pass. Example: an answer after 30 seconds
                // ends the wait within about 100 ms and returns that answer.
                while (_promptForSecurityClassesGrant && ((DateTime.Now - time).TotalSeconds < 120))
                {
                    Thread.Sleep(100);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            // Returns whatever SecurityClassesGranted stored last, or the request itself if no
            // answer came.
            return _secClassesGranted;
        }
        /// <summary>
        /// Blocks the client's callback in the same way as the grant handler, so GetStatus can show
        /// the DSK dialog and DskSubmitted can supply the PIN.
        /// </summary>
        private string ValidateDskAndEnterPinEventHandler(string dsk)
        {
            try
            {
                // Overwrites any smart start DSK with the one the device reports, which is the
                // value GetStatus puts into the dialog.
                _dsk = dsk;
                _promptForDsk = true;
                lock (_logs) _logs.Add($"Validate DSK ({dsk}) and enter PIN.");
                var time = DateTime.Now;
                // Waits up to 120 seconds in 100 ms steps; the loop ends early when DskSubmitted
                // or an abort seen by GetStatus clears the flag.
                while (_promptForDsk && ((DateTime.Now - time).TotalSeconds < 120))
                {
                    Thread.Sleep(100);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return _pin;
        }
        /// <summary>
        /// Used with AddNodeInterviewEventHandlers so each node is subscribed at most once, and to
        /// unsubscribe once its interview ends.
        /// </summary>
        private void RemoveNodeInterviewEventHandlers(ZWaveNode node)
        {
            node.NodeInterviewStarted -= NodeInterviewStartedEventHandler;
            node.NodeInterviewCompleted -= NodeInterviewCompletedEventHandler;
            node.NodeInterviewFailed -= NodeInterviewFailedEventHandler;
        }
        private void AddNodeInterviewEventHandlers(ZWaveNode node)
        {
            node.NodeInterviewStarted += NodeInterviewStartedEventHandler;
            node.NodeInterviewCompleted += NodeInterviewCompletedEventHandler;
            node.NodeInterviewFailed += NodeInterviewFailedEventHandler;
        }
        /// <summary>
        /// Marks that a node answered; this alone stops the post-stop timer from treating the
        /// inclusion as a no-change abort.
        /// </summary>
        private void NodeFoundEventHandler(int nodeId)
        {
            try
            {
                _nodeFound = true;
                lock (_logs) _logs.Add($"Node {nodeId} found.");
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        /// <summary>
        /// Subscribes to the new node's interview events so their progress shows in the log,
        /// unsubscribing first to avoid double entries.
        /// </summary>
        private void NodeAddedEventHandler(ZWaveJS.NET.ZWaveNode node, InclusionResultArgs args)
        {
            try
            {
                RemoveNodeInterviewEventHandlers(node);
                AddNodeInterviewEventHandlers(node);
                lock (_logs) _logs.Add($"Node {node.id} has been added.");
                _nodeAdded = true;
                // Only adds a warning; the inclusion goes on and can still end in success.
                if (args.lowSecurity)
                {
                    lock (_logs) _logs.Add($"Warning: node {node.id} has been added insecurely, to try a secure inclusion again, remove it first.");
                }
                lock (_logs) _logs.Add($"Starting interview for node {node.id}...");
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        private void NodeInterviewFailedEventHandler(ZWaveNode node, NodeInterviewFailedEventArgs args)
        {
            try
            {
                lock (_logs) _logs.Add($"Interview failed for node {node.id}, attempt {args.attempt}/{args.maxAttempts}: {args.errorMessage}");
                // Earlier failed attempts keep the subscriptions so later retries are still
                // logged; only the final failure drops them.
                if (args.isFinal)
                {
                    RemoveNodeInterviewEventHandlers(node);
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        private void NodeInterviewCompletedEventHandler(ZWaveNode node)
        {
            try
            {
                lock (_logs) _logs.Add($"Interview completed for node {node.id}.");
                // Unsubscribed here because the interview is over; later events from this node are
                // not this page's concern.
                RemoveNodeInterviewEventHandlers(node);
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        private void NodeInterviewStartedEventHandler(ZWaveNode node)
        {
            try
            {
                lock (_logs) _logs.Add($"Interview started for node {node.id}.");
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        /// <summary>
        /// Records the new mapping as the one this inclusion produced and waits for its Ready event
        /// before GetStatus reports success.
        /// </summary>
        private void DeviceMappingAddedEventHandler(DeviceMapping deviceMapping)
        {
            try
            {
                _addedDeviceMapping = deviceMapping;
                lock (_logs) _logs.Add($"Device mapping for node {deviceMapping.NodeId} has been added.");
                deviceMapping.Ready -= DeviceMappingReadyEventHandler;
                deviceMapping.Ready += DeviceMappingReadyEventHandler;
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        private void DeviceMappingReadyEventHandler(DeviceMapping deviceMapping)
        {
            try
            {
                // Only the mapping recorded by DeviceMappingAddedEventHandler counts; a Ready
                // event for another node is ignored and leaves this handler subscribed.
                if (deviceMapping.NodeId == _addedDeviceMapping.NodeId)
                {
                    // This flag ends the polling, and GetStatus moves the page on to the configure
                    // step.
                    _deviceMappingReady = true;
                    lock (_logs) _logs.Add($"Device mapping for node {deviceMapping.NodeId} ({deviceMapping.FullName}) is ready.");
                    deviceMapping.Ready -= DeviceMappingReadyEventHandler;
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        /// <summary>
        /// A stop is also the normal end of inclusion, so without an abort request it is not
        /// treated as a failure at once.
        /// </summary>
        private void InclusionStoppedEventHandler()
        {
            try
            {
                lock (_logs) _logs.Add("Inclusion process stopped.");
                _inclusionProcessRunning = false;
                if (_abortRequestSent)
                {
                    _aborted = true;
                }
                else
                {
                    // One-shot timer: AutoReset false makes it fire once, after 15000 ms, giving
                    // found, added or prompt events time to arrive before the check below.
                    var timer = new Timer();
                    timer.Elapsed += OnInclusionStoppedTimedEvent;
                    timer.Interval = 15000;
                    timer.AutoReset = false;
                    timer.Enabled = true;
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        private void OnInclusionStoppedTimedEvent(Object source, ElapsedEventArgs e)
        {
            try
            {
                // Declares an abort only if nothing at all happened: no node found or added, no
                // prompt raised and no DSK recorded. Example: a stop with no device in range
                // leaves all five unset, so the page shows ABORTED about 15 seconds later.
                if (!_nodeFound && !_promptForDsk && string.IsNullOrEmpty(_dsk) && !_promptForSecurityClassesGrant && !_nodeAdded)
                {
                    lock (_logs) _logs.Add("No changes detected after inclusion process stopped");
                    _aborted = true;
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        /// <summary>
        /// Marks inclusion as running, so that Abort calls StopInclusion rather than marking the
        /// inclusion aborted straight away.
        /// </summary>
        private void InclusionStartedEventHandler(bool Secure)
        {
            try
            {
                lock (_logs) _logs.Add("Inclusion process started.");
                _inclusionProcessRunning = true;
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
        /// <summary>
        /// Polled by the page. The checks run in priority order (mapping ready, aborted, security
        /// prompt, DSK prompt), and only the last branch schedules another poll, so each of the
        /// others stops the loop.
        /// </summary>
        private JsonResponse GetStatus(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                // The whole log is sent each time and replaces the table body, so the page needs
                // no state of its own about which lines it already shows.
                if (_logs.Count > 0)
                {
                    var rows = new StringBuilder();
                    List<string> logs;
                    // A copy is taken under the lock so handlers can keep adding lines while the
                    // rows are built.
                    lock (_logs) logs = _logs.ToList();
                    foreach (var log in logs)
                    {
                        rows.AppendLine($"<tr><td>{log}</td></tr>");
                    }
                    pageActions.Add(new FeaturePageAction("set_html", "tbody.include-log", rows.ToString()));
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step2-log-table-body", null));
                }
                if (_deviceMappingReady)
                {
                    // Reaching either end state drops the network subscriptions so later events
                    // cannot change this page's fields.
                    RemoveEventHandlers();
                    // A ready flag with no recorded mapping reports failure rather than success.
                    if (_addedDeviceMapping == null)
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", $"Include process FAILED for an unknown reason. Please try again."));
                        pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#step3-summary-txt", $"Include process SUCCEEDED adding device."));
                        // Fills the configure step with the mapping's name and node id;
                        // ConfigureDevice later reads the node id back from the page.
                        var hsName = _addedDeviceMapping.FullName;
                        pageActions.Add(new FeaturePageAction("set_value", "#devicename-input", hsName));
                        pageActions.Add(new FeaturePageAction("set_value", "#device-node-id", _addedDeviceMapping.NodeId.ToString()));
                        pageActions.Add(new FeaturePageAction("next_step", "#process-stepper", null));
                    }
                }
                else if(_aborted)
                {
                    RemoveEventHandlers();
                    // Clearing both prompt flags lets a callback that is still blocked in its wait
                    // loop return at once.
                    _promptForSecurityClassesGrant = false;
                    _promptForDsk = false;
                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", $"Include process ABORTED."));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "5"));
                }
                else if (_promptForSecurityClassesGrant)
                {
                    // Checkboxes for classes not requested are disabled, and the checks below tick
                    // exactly the requested ones. Example: a request for S2_Authenticated and
                    // S0_Legacy enables and ticks #s2au and #s0 and disables and unticks #s2ac and
                    // #s2un.
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.securityClasses.Contains(SecurityClass.S2_AccessControl) ? "remove_prop" : "add_prop", "#s2ac", "disabled"));
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.securityClasses.Contains(SecurityClass.S2_Authenticated) ? "remove_prop" : "add_prop", "#s2au", "disabled"));
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.securityClasses.Contains(SecurityClass.S2_Unauthenticated) ? "remove_prop" : "add_prop", "#s2un", "disabled"));
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.securityClasses.Contains(SecurityClass.S0_Legacy) ? "remove_prop" : "add_prop", "#s0", "disabled"));
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.clientSideAuth ? "remove_prop" : "add_prop", "#cs-auth", "disabled"));

                    pageActions.Add(new FeaturePageAction(_secClassesRequested.securityClasses.Contains(SecurityClass.S2_AccessControl) ? "add_prop" : "remove_prop", "#s2ac", "checked"));
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.securityClasses.Contains(SecurityClass.S2_Authenticated) ? "add_prop" : "remove_prop", "#s2au", "checked"));
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.securityClasses.Contains(SecurityClass.S2_Unauthenticated) ? "add_prop" : "remove_prop", "#s2un", "checked"));
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.securityClasses.Contains(SecurityClass.S0_Legacy) ? "add_prop" : "remove_prop", "#s0", "checked"));
                    pageActions.Add(new FeaturePageAction(_secClassesRequested.clientSideAuth ? "add_prop" : "remove_prop", "#cs-auth", "checked"));
                    pageActions.Add(new FeaturePageAction("show_dialog", "#authentication-mode-dialog", null));
                }
                
                else if (_promptForDsk)
                {
                    // Marks the label active so it does not overlap the DSK value placed in the
                    // input.
                    pageActions.Add(new FeaturePageAction("add_class", "#dsk-label", "active"));
                    pageActions.Add(new FeaturePageAction("set_value", "#dsk", _dsk));
                    pageActions.Add(new FeaturePageAction("show_dialog", "#dsk-dialog", null));
                }
                else
                {
                    var jsonReq = new JsonRequest() { Request = GetIncludeStatusKey };
                    // No end state and no prompt yet, so the page is asked to poll again.
                    pageActions.Add(new CallbackPageAction(jsonReq.ToJson(), 2000));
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
        /// Takes the user's answer from the security dialog and releases the blocked grant
        /// callback.
        /// </summary>
        private JsonResponse SecurityClassesGranted(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                var req = new GrantSecurityClassesJsonRequest(request);
                // The grant is stored before the flag is cleared, because the waiting callback
                // returns the stored grant as soon as it sees the flag cleared.
                _secClassesGranted = req.GetInclusionGrant();
                _promptForSecurityClassesGrant = false;
                var jsonReq = new JsonRequest() { Request = GetIncludeStatusKey };
                // Polling stopped while the dialog was open, so it is started again here.
                pageActions.Add(new FeaturePageAction("callback", "2000", jsonReq.ToJson()));
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
            response.PageActions = pageActions;
            return response;
        }
        /// <summary>
        /// Takes the PIN from the DSK dialog and releases the blocked DSK callback; the PIN is
        /// stored before the flag is cleared, for the same reason as in SecurityClassesGranted.
        /// </summary>
        private JsonResponse DskSubmitted(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                var req = new DskJsonRequest(request);
                _pin = req.Pin;
                _promptForDsk = false;
                var jsonReq = new JsonRequest() { Request = GetIncludeStatusKey };
                pageActions.Add(new FeaturePageAction("callback", "2000", jsonReq.ToJson()));
                response.PageActions = pageActions;
                return response;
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
        /// Last step: finds the mapping for the node id the page sends back and creates or updates
        /// the HomeSeer device with the chosen name and locations.
        /// </summary>
        private JsonResponse ConfigureDevice(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                var req = new ConfigureDeviceJsonRequest(request);
                // A value that is not a number throws here, which the catch turns into a warning
                // and a reset of the stepper feedback.
                var nodeId = Convert.ToInt32(req.DeviceNodeId);
                if (_network.DeviceMappings.ContainsKey(nodeId))
                {
                    _network.DeviceMappings[nodeId].CreateUpdateHsDevice(0, true, req.DeviceName, req.DeviceLocation1, req.DeviceLocation2);
                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Include process SUCCEEDED " + _network.DeviceMappings[nodeId].FullName + " " + $"({_network.DeviceMappings[nodeId].HsDeviceRef}) has been created."));
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper", null));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", $"Could not find device mapping for node {nodeId}"));
                    pageActions.Add(new FeaturePageAction("destroy_feedback", "#process-stepper", null));
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                pageActions.Add(new FeaturePageAction("destroy_feedback", "#process-stepper", null));
            }
            response.PageActions = pageActions;
            return response;
        }
        /// <summary>
        /// Smart start provisioning is removed first, then a running inclusion is stopped. If none
        /// is running, the abort is marked at once; otherwise InclusionStoppedEventHandler marks it
        /// when the stop event arrives.
        /// </summary>
        private JsonResponse Abort(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                lock (_logs) _logs.Add("Aborting...");
                // A smart start entry would stay active on the controller, so it is removed even
                // though inclusion may never have started.
                if (_smartStart && !string.IsNullOrEmpty(_dsk))
                {
                    lock (_logs) _logs.Add($"Removing provisioning entry for DSK={_dsk}");
                    var unprovisionResult = Task.Run(async () => { return await _network.ZWaveJsClient.Controller.UnprovisionSmartStartNode(_dsk); }).GetAwaiter().GetResult();
                    if (unprovisionResult.Success)
                    {
                        lock (_logs) _logs.Add("Provisioning entry removed successfully");
                    }
                    else
                    {
                        lock (_logs) _logs.Add("Failed to remove provisioning entry: " + unprovisionResult.Message);
                    }
                }
                if (_inclusionProcessRunning)
                {
                    // Set before StopInclusion is called so the InclusionStopped event, which can
                    // fire during the call, already sees the abort request.
                    _abortRequestSent = true;
                    lock (_logs) _logs.Add("Stopping inclusion process");
                    var stopResult = Task.Run(async () => { return await _network.ZWaveJsClient.Controller.StopInclusion(); }).GetAwaiter().GetResult();
                    if (!stopResult.Success)
                    {
                        lock (_logs) _logs.Add("Failed to stop inclusion process: " + stopResult.Message);
                    }
                }
                else
                {
                    _aborted = true;
                }
                
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
            // On success no page action is returned; the GetStatus poll that is already running
            // shows the ABORTED summary.
            response.PageActions = pageActions;
            return response;
        }
    }
}
