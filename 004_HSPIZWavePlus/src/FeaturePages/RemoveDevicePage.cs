/*
 * Runs a three-step exclusion flow on a chosen network. load-page fills the network list, or shows
 * an alert when no network is enabled. start-exclude resets the shared state, subscribes to that
 * network's Z-Wave JS controller events and begins exclusion. Each get-exclude-status answer then
 * either schedules the next poll 2000 ms later or, once a node has been removed or the run
 * aborted, detaches the handlers and moves to step 3. The event handlers only append log lines and
 * set _removedNodeId, _aborted and _exclusionProcessRunning; GetStatus turns these into page
 * actions, and Abort stops a started exclusion and marks the run aborted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using ZWaveJS.NET;
using ZWaveJS.NET.Enums;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// Feature page that guides the user through removing (excluding) a Z-Wave device. Like the add
    /// device page, state is kept in instance fields shared by the request callbacks and the
    /// Z-Wave JS event handlers, and the browser polls get-exclude-status. The network controller
    /// deletes the removed node's devices when the controller reports the node removed.
    /// </summary>
    public class RemoveDevicePage : AbstractFeaturePage
    {
        public RemoveDevicePage()
        {
            // Each request key goes to one handler; the keys must match what the page posts.
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(StartExcludeKey, StartExclude);
            RegisterRequestCallback(AbortExcludeKey, Abort);
            RegisterRequestCallback(GetExcludeStatusKey, GetStatus);
        }
        public override string Title { get; set; } = "Remove Device";

        public override string FileName { get; set; } = "remove-device.html";

        /// <summary>
        /// Log lines shown on the page; the list is also the lock taken around each change to it.
        /// </summary>
        private List<string> _logs = new List<string>();
        /// <summary>
        /// Set by the started and stopped events; Abort only calls StopExclusion while it is true.
        /// </summary>
        private bool _exclusionProcessRunning = false;
        private bool _aborted = false;
        /// <summary>
        /// 0 means no node has been removed yet in this run.
        /// </summary>
        private int _removedNodeId = 0;
        /// <summary>
        /// The network picked by the last start-exclude; the handlers are attached to it and later
        /// requests use it.
        /// </summary>
        private NetworkController _network = null;
        private static Controller _controller = Controller.GetInstance();
        private const string LoadPageKey = "load-page";
        private const string StartExcludeKey = "start-exclude";
        private const string AbortExcludeKey = "abort-exclude";
        private const string GetExcludeStatusKey = "get-exclude-status";

        /// <summary>
        /// Builds the network dropdown, preselected when there is exactly one enabled network.
        /// </summary>
        private string BuildHtmlNetworkList()
        {
            var res = new StringBuilder();
            var count = _controller.EnabledNetworkControllers.Count();
            res.AppendLine("<select class='mdb-select md-form' id='network-sl' required>");
            // With two or more networks the placeholder is selected; with exactly one, that
            // network's option is selected instead.
            res.AppendLine($"<option value='-1' disabled {(count > 1 ? "selected" : "")}>Select Network</option>");
            foreach (var network in _controller.EnabledNetworkControllers)
            {
                res.AppendLine($"<option value='{network.Id}' {(count == 1 ? "selected" : "")}>{network.FriendlyName}</option>");
            }
            res.AppendLine("</select>");
            return res.ToString();
        }

        private JsonResponse LoadPage(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                // With no enabled network, the stepper is hidden and only the alert is shown.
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
                    pageActions.Add(new FeaturePageAction("set_text", "#step1-intro-text", "Choose a network then tap CONTINUE to start the process to remove a Z-Wave device."));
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

        private void AddEventHandlers()
        {
            // The caller must set _network first; nothing is attached while it is null.
            if (_network != null)
            {
                _network.ZWaveJsClient.Controller.ExclusionStarted += ExclusionStartedEventHandler;
                _network.ZWaveJsClient.Controller.ExclusionStopped += ExclusionStoppedEventHandler;
                _network.ZWaveJsClient.Controller.NodeRemoved += NodeRemovedEventHandler;
            }
        }

        private void RemoveEventHandlers()
        {
            if (_network?.ZWaveJsClient?.Controller != null)
            {
                _network.ZWaveJsClient.Controller.ExclusionStarted -= ExclusionStartedEventHandler;
                _network.ZWaveJsClient.Controller.ExclusionStopped -= ExclusionStoppedEventHandler;
                _network.ZWaveJsClient.Controller.NodeRemoved -= NodeRemovedEventHandler;
            }
        }

        private JsonResponse StartExclude(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                // Reset before starting, so a previous run's node id or aborted flag cannot end
                // this run on its first poll.
                lock (_logs) _logs.Clear();
                _aborted = false;
                _removedNodeId = 0;
                _exclusionProcessRunning = false;
                var req = new StartExcludeJsonRequest(request);
                _network = _controller.GetNetworkControllerByNetworkId(req.NetworkId);
                if (_network?.ZWaveJsClient?.Controller != null)
                {
                    // Detaching first keeps a repeated start from subscribing each handler twice,
                    // which would log every event twice; subscribing before BeginExclusion makes
                    // sure the started event is not missed.
                    RemoveEventHandlers();
                    AddEventHandlers();
                    // Blocks the request until the controller answers the begin call.
                    var result = Task.Run(async () => { return await _network.ZWaveJsClient.Controller.BeginExclusion(); }).GetAwaiter().GetResult();
                    if (!result.Success)
                    {
                        // Nothing will poll after a failed start, so the handlers are detached
                        // here.
                        RemoveEventHandlers();
                        pageActions.Add(new FeaturePageAction("set_text", "#step3-summary-txt", "Remove process did not start for an unknown reason. Please try again. " + result.Message));
                        pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "3"));
                    }
                    else
                    {
                        lock (_logs) _logs.Add("Put the device in exclusion mode.");
                        var jsonReq = new JsonRequest() { Request = GetExcludeStatusKey };
                        // Starts the poll chain; each GetStatus answer either renews it or ends
                        // it.
                        pageActions.Add(new CallbackPageAction(jsonReq.ToJson(), 2000));
                    }
                }
                else
                {
                    // No network with that id, or it has no connected controller: back to step 1.
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", "The selected network is not ready."));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "1"));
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

        private void ExclusionStartedEventHandler()
        {
            lock (_logs) _logs.Add("Exclusion process started.");
            _exclusionProcessRunning = true;
        }

        /// <summary>
        /// The controller stops exclusion by itself after a node left or after its timeout; without
        /// a removed node that ends the process as aborted.
        /// </summary>
        private void ExclusionStoppedEventHandler()
        {
            lock (_logs) _logs.Add("Exclusion process stopped.");
            _exclusionProcessRunning = false;
            // If the node removal came first, the run is left as a success.
            if (_removedNodeId == 0)
            {
                _aborted = true;
            }
        }

        private void NodeRemovedEventHandler(ZWaveNode node, RemoveNodeReason reason)
        {
            // A non-zero id makes the next GetStatus report success.
            _removedNodeId = node.id;
            lock (_logs) _logs.Add($"Node {node.id} has been removed ({reason}).");
        }

        private JsonResponse GetStatus(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                // The whole log table is rebuilt on every poll from a copy taken under the lock.
                if (_logs.Count > 0)
                {
                    var rows = new StringBuilder();
                    List<string> logs;
                    lock (_logs) logs = _logs.ToList();
                    foreach (var log in logs)
                    {
                        rows.AppendLine($"<tr><td>{log}</td></tr>");
                    }
                    pageActions.Add(new FeaturePageAction("set_html", "tbody.exclude-log", rows.ToString()));
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step2-log-table-body", null));
                }
                // Success is checked before abort, so a removed node wins even if Abort or a stop
                // without removal has also set _aborted.
                if (_removedNodeId > 0)
                {
                    RemoveEventHandlers();
                    pageActions.Add(new FeaturePageAction("set_text", "#step3-summary-txt", $"Remove process SUCCEEDED: node {_removedNodeId} has been removed."));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "3"));
                }
                else if (_aborted)
                {
                    RemoveEventHandlers();
                    pageActions.Add(new FeaturePageAction("set_text", "#step3-summary-txt", "Remove process ABORTED."));
                    pageActions.Add(new FeaturePageAction("set_step", "#process-stepper", "3"));
                }
                else
                {
                    // Neither removed nor aborted yet, so another poll is scheduled in 2000 ms.
                    var jsonReq = new JsonRequest() { Request = GetExcludeStatusKey };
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

        private JsonResponse Abort(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();
            try
            {
                lock (_logs) _logs.Add("Aborting...");
                // If exclusion never reported starting, there is nothing to stop on the
                // controller.
                if (_exclusionProcessRunning && _network?.ZWaveJsClient?.Controller != null)
                {
                    var stopResult = Task.Run(async () => { return await _network.ZWaveJsClient.Controller.StopExclusion(); }).GetAwaiter().GetResult();
                    if (!stopResult.Success)
                    {
                        lock (_logs) _logs.Add("Failed to stop exclusion process: " + stopResult.Message);
                    }
                }
                // Set even if stopping failed, so the next poll ends the run at step 3 unless a
                // node was removed.
                _aborted = true;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
            // No page actions on success; the abort shows up on the next get-exclude-status poll.
            response.PageActions = pageActions;
            return response;
        }
    }
}
