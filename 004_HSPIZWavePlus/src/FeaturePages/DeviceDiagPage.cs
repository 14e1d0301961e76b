/*
 * Serves the device diagnostics feature page by answering two named browser requests with lists of
 * FeaturePageAction steps for the page's script to run. load-page fills a searchable device
 * drop-down from the shared controller's mappings and preselects the device named by home id and
 * node id. When a diagnostic is named, it also queues actions that select the device and the
 * function. start-func looks up that device's mapping and runs ping, remove failed node,
 * reinterview or route rebuild, blocking until the result is known. Both handlers parse the
 * request into DeviceDiagnosticRequest first and turn any exception into a warning popup rather
 * than an error response.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWavePlus.DeviceMappings;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class DeviceDiagPage : AbstractFeaturePage
    {
        public override string Title { get; set; } = "Device Diagnostics";
        public override string FileName { get; set; } = "device-diag.html";

        //Keys
        private static Controller _controller = Controller.GetInstance();
        private const string LoadPageKey = "load-page";
        private const string StartFuncKey = "start-func";

        /// <summary>
        /// Each key is tied to its handler here, so both handlers are registered as soon as the
        /// page object exists.
        /// </summary>
        public DeviceDiagPage()
        {
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(StartFuncKey, StartSelectedFunction);
        }

        /// <summary>
        /// Builds the initial page state: the response wraps the incoming request, and the action
        /// list filled below is attached at the end, even when an exception was caught.
        /// </summary>
        private HomeSeer.PluginSdk.Features.Responses.JsonResponse LoadPage(JsonRequest request)
        {
            var result = new PageActionResponse(request);

            //Our function to be passed
            var pageActions = new List<FeaturePageAction>();

            // Parsing sits inside the try, so a request missing home-id, node-id or device-diag
            // produces a warning popup instead of a device list.
            try
            {
                //Parse the request to our class
                var parsedRequest = new DeviceDiagnosticRequest(request);

                //Handle the no roots scenario first
                if (_controller.GetAllDeviceMappingsSortedByFullName().Count() == 0)
                {
                    // With no mappings the stepper content is hidden and the alert message is
                    // shown, and no device list is queued.
                    pageActions.Add(new FeaturePageAction("hide", "#stepper-content"));
                    pageActions.Add(new FeaturePageAction("set_text", "#alert-message", "No Z-Wave devices found."));
                    pageActions.Add(new FeaturePageAction("show", "#alert-message"));
                }
                else
                {
                    //Load the device list
                    pageActions.Add(new FeaturePageAction("set_html", "#device-list", BuildHtmlDeviceList(parsedRequest.HomeId, parsedRequest.NodeId)));

                    //The hs3 selects must be initialized...
                    pageActions.Add(new FeaturePageAction("init_select", "#device-id-sl"));

                    //Set the function drop down, and automatically select the device on the next page
                    if (!string.IsNullOrEmpty(parsedRequest.DeviceDiagnostic))
                    {
                        // These three actions are queued in order: select the device, set the
                        // function drop-down to the requested diagnostic, then select that
                        // function, e.g. device-diag=ping sets #function-sl to ping.
                        pageActions.Add(new FeaturePageAction("select_device", ""));
                        pageActions.Add(new FeaturePageAction("set_value", "#function-sl", parsedRequest.DeviceDiagnostic));
                        pageActions.Add(new FeaturePageAction("select_function", ""));
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message reaches the user, while the full exception text with its stack
                // trace goes to the trace log.
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            //Finish up
            result.PageActions = pageActions;
            return result;
        }

        /// <summary>
        /// Each option value joins the hex home id and node id with a hyphen, e.g. home id H and
        /// node 5 gives H-5. An option is marked selected only when both parts equal the passed
        /// ids, and the disabled -1 placeholder is selected when nodeId is null or empty.
        /// </summary>
        private string BuildHtmlDeviceList(string homeId, string nodeId)
        {
            //New string builder
            var htmlString = new StringBuilder();

            //Dropdown for Zwave root device selection
            htmlString.AppendLine("<select class='mdb-select md-form' id='device-id-sl' searchable='Search for a device here...' required>");
            htmlString.AppendLine($"<option value='-1' disabled {(String.IsNullOrEmpty(nodeId) ? "selected" : "")}>Select Device</option>");

            foreach (var tempDeviceMapping in _controller.GetAllDeviceMappingsSortedByFullName())
            {
                htmlString.AppendLine(string.Format("<option value='{0}-{1}' {2}>{3}</option>",
                    tempDeviceMapping.ZWaveHomeIdAsHex,
                    tempDeviceMapping.NodeId,
                    (tempDeviceMapping.ZWaveHomeIdAsHex == homeId && tempDeviceMapping.NodeId.ToString() == nodeId) ? "selected" : "",
                    tempDeviceMapping.FullName));
            }

            htmlString.AppendLine("</select>");

            //Return result
            return htmlString.ToString();
        }

        /// <summary>
        /// Runs the chosen diagnostic on one device and advances the stepper with a summary text.
        /// Each client call is started with Task.Run and waited on synchronously, so the request
        /// returns only after the call completes or throws.
        /// </summary>
        private HomeSeer.PluginSdk.Features.Responses.JsonResponse StartSelectedFunction(JsonRequest request)
        {
            var result = new PageActionResponse(request);

            //Our function to be passed
            var pageActions = new List<FeaturePageAction>();

            try
            {
                //Parse the request to our class
                var parsedRequest = new DeviceDiagnosticRequest(request);

                //Get the node mapping
                var nodeId = Convert.ToInt32(parsedRequest.NodeId);
                // A non-numeric node id throws in Convert.ToInt32, and any failure in the
                // controller lookup or the DeviceMappings indexer is caught below.
                var homeId = parsedRequest.HomeId;
                var networkController = _controller.GetNetworkControllerByHomeId(homeId);
                var mapping = networkController.DeviceMappings[nodeId];

                var resultSummary = "";

                //Process function and display results
                switch (parsedRequest.DeviceDiagnostic)
                {
                    // Each case maps the boolean result of the mapping's call to a success or
                    // failure sentence naming the device.
                    case "ping":
                        if (Task.Run(async () => await mapping.Ping()).GetAwaiter().GetResult()) { resultSummary = $"Successfully pinged {mapping.FullName}"; }
                        else { resultSummary = $"Failed to ping {mapping.FullName}"; }
                        break;

                    case "remove-failed-node":
                        if (Task.Run(async () => await mapping.RemoveFailedNode()).GetAwaiter().GetResult()) { resultSummary = $"Successfully removed {mapping.FullName}"; }
                        else { resultSummary = $"Failed to remove {mapping.FullName}"; }
                        break;

                    case "reinterview": 
                        if (Task.Run(async () => await mapping.Reinterview()).GetAwaiter().GetResult()) { resultSummary = $"Successfully interviewed {mapping.FullName}"; }
                        else { resultSummary = $"Failed to interview {mapping.FullName}"; }
                        break;

                    case "rebuild-routes":
                        if (Task.Run(async () => await mapping.RebuilNodeRoutes()).GetAwaiter().GetResult()) { resultSummary = $"Successfully rebuilt node routes for {mapping.FullName}"; }
                        else { resultSummary = $"Failed to rebuild node routes for {mapping.FullName}"; }
                        break;

                    // An unknown function name is reported in the summary rather than thrown, so
                    // the stepper still advances.
                    default:
                        resultSummary = $"Unknown diagnostic function {parsedRequest.DeviceDiagnostic}. Please try again.";
                        break;
                }

                //Add page actions
                pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", resultSummary));
                pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
            }
            catch (Exception ex)
            {
                // On failure the summary text and next_step are still queued, so the user reaches
                // the result step with the error shown both in a popup and in the summary.
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", "Device diagnostic function FAILED. Please try again. - " + ex.Message));
                pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
            }

            //Finish up
            result.PageActions = pageActions;
            return result;
        }
    }
}
