/*
 * Serves a plugin feature page that lists the Z-Wave nodes of each enabled network and lets the
 * user create, update or convert the HomeSeer devices mapped to them. The constructor binds six
 * request keys to handlers. Each handler parses its request, finds the network by its hex home ID,
 * acts on that network's device mappings, and answers with a list of page actions (HTML to set,
 * values to fill, dialogs to show, messages to pop). HTML is built top-down: the page body, then a
 * tab header and a tab pane per network, then an accordion card per node. When a legacy device
 * matches a node that has no live HomeSeer device, the single and bulk handlers first return a
 * confirmation dialog, and a second request does the conversion.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.ZWave;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.FeaturePages
{
    internal class ManageDevicesPage : AbstractFeaturePage
    {
        /// <summary>
        /// Shared controller instance; every handler uses it to list enabled networks or to look up
        /// a network by its hex home ID.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();
        /// <summary>
        /// HomeSeer host interface, taken from the same controller instance. It is used to check
        /// whether a mapped device ref still exists and to read a legacy device's location and name
        /// properties.
        /// </summary>
        private static IHsController _hs = Controller.GetInstance().HS;

        public override string FileName
        {
            get;
            set;
        } = "manage-devices.html";

        public override string Title
        {
            get;
            set;
        } = "Manage Devices";

        // Constants
        private const string LoadPageKey = "load-page";
        /// <summary>
        /// Request keys. The constructor routes each one to the handler of matching name.
        /// </summary>
        private const string ReimportDeviceKey = "reimport-device";
        private const string ReimportAllDevicesKey = "reimport-all-devices";
        private const string ConvertLegacyDeviceKey = "convert-legacy-device";
        private const string ConvertAllLegacyDevicesKey = "convert-all-legacy-devices";
        private const string ConvertLegacyEventActionsKey = "convert-legacy-event-actions";

        /// <summary>
        /// Registers each handler with the base page so that a request carrying one of the keys is
        /// dispatched to it. A handler not registered here is never reached through the page.
        /// </summary>
        public ManageDevicesPage() : base()
        {
            RegisterRequestCallback(ManageDevicesPage.LoadPageKey, LoadPage);
            RegisterRequestCallback(ManageDevicesPage.ReimportDeviceKey, ReimportDevice);
            RegisterRequestCallback(ManageDevicesPage.ReimportAllDevicesKey, ReimportAllDevices);
            RegisterRequestCallback(ManageDevicesPage.ConvertLegacyDeviceKey, ConvertLegacyDevice);
            RegisterRequestCallback(ManageDevicesPage.ConvertAllLegacyDevicesKey, ConvertAllLegacyDevices);
            RegisterRequestCallback(ManageDevicesPage.ConvertLegacyEventActionsKey, ConvertLegacyEventActions);
        }

        /// <summary>
        /// Returns the initial page content. With no enabled network, it replaces the body with a
        /// link to the add-network page and reveals the alert element. Otherwise it sets the tabbed
        /// body, then asks the client to initialise tooltips; that action comes after the HTML is
        /// set so that the tooltip elements already exist. On an exception, the message is logged
        /// at error level and the full trace at trace level, and a warning popup is added after any
        /// actions queued before the failure.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            PageActionResponse pageActionResponse = new PageActionResponse(request);
            List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

            try
            {
                // Count() enumerates the enabled networks. Zero means there is no tab to build.
                if (_controller.EnabledNetworkControllers.Count() == 0)
                {
                    pageActions.Add(new FeaturePageAction("set_html", "#page-body", "No Z-Wave network has been configured. Got to the <a href='/ZWavePlus/add-network.html'>Add Network page</a> to add one"));
                    pageActions.Add(new FeaturePageAction("show", "#alert-message", null));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("set_html", "#page-body", BuildHtmlPageBody()));
                    pageActions.Add(new FeaturePageAction("init_tooltips", "", null));
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionResponse.PageActions = pageActions;
            return pageActionResponse;
        }

        /// <summary>
        /// Builds a tab strip and its tab-content container by walking the enabled networks twice
        /// in the same order, so header and pane pair up through the shared network Id. Only the
        /// first network in each loop is marked active. For example, with networks A and B, A's tab
        /// and A's pane are active and B's pane stays hidden until its tab is clicked.
        /// </summary>
        private string BuildHtmlPageBody()
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendLine("<ul class=\"nav nav-tabs hs-tabs\" role=\"tablist\">");

            bool activeTab = true;
            foreach (NetworkController network in _controller.EnabledNetworkControllers)
            {
                sb.AppendLine(BuildHtmlNetworkTabHeader(network, activeTab));
                activeTab = false;
            }

            sb.AppendLine("</ul>");
            sb.AppendLine("<div class=\"tab-content card pt-2\">");

            // Reset so that the first pane is active, matching the first header made active above.
            activeTab = true;
            foreach (NetworkController network in _controller.EnabledNetworkControllers)
            {
                sb.AppendLine(BuildHtmlNetworkTabContent(network, activeTab));
                activeTab = false;
            }

            sb.AppendLine("</div>");

            return sb.ToString();
        }

        /// <summary>
        /// Builds one tab link. Its href targets the pane id network-tab-md-{Id} produced by
        /// BuildHtmlNetworkTabContent, so the two id patterns must stay in step. The tooltip shows
        /// the home ID in hex, and the friendly name is HTML-encoded before it is inserted.
        /// </summary>
        private string BuildHtmlNetworkTabHeader(NetworkController network, bool active)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendLine("<li class=\"nav-item\">");
            sb.AppendLine($"  <a class=\"nav-link {(active ? "active" : "")}\" id=\"network-tab-{network.Id}\" data-toggle=\"tab\" href=\"#network-tab-md-{network.Id}\" role=\"tab\" aria-controls=\"network-tab-md-{network.Id}\" aria-selected=\"{(active ? "true" : "false")}\" data-tooltip=\"tooltip\" data-placement=\"top\" title=\"Home ID: {network.ZWaveHomeIdAsHex}\">{WebUtility.HtmlEncode(network.FriendlyName)}</a>");
            sb.AppendLine("</li>");

            return sb.ToString();
        }

        /// <summary>
        /// Builds one network's tab pane. When the client's controller is available, the pane holds
        /// the node list inside a div with id device-list-{Id}, which the create and update
        /// handlers later replace, plus buttons for the bulk actions. Otherwise a short notice
        /// stands in for the list.
        /// </summary>
        private string BuildHtmlNetworkTabContent(NetworkController network, bool active)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendLine($"<div class=\"tab-pane fade {(active ? "show active" : "")}\" id=\"network-tab-md-{network.Id}\" role=\"tabpanel\">");

            // Through the null-conditional chain, a missing client or a missing client controller
            // both lead to the not-connected notice.
            if (network?.ZWaveJsClient?.Controller != null)
            {
                sb.AppendLine($"  <div id=\"device-list-{network.Id}\" class=\"mt-1 mb-1 no-gutters\">");
                sb.AppendLine(BuildHtmlDeviceList(network));
                sb.AppendLine("  </div>");

                sb.AppendLine("  <div class=\"row mt-1 mb-1 no-gutters\">");
                sb.AppendLine("    <div class=\"col\">");
                sb.AppendLine("      <a href=\"/ZWavePlus/add-device.html\" class=\"btn btn-primary\">Add Z-Wave Device</a>");
                sb.AppendLine("      <a href=\"/ZWavePlus/remove-device.html\" class=\"btn btn-primary\">Remove Z-Wave Device</a>");

                // The hex home ID is embedded in each bulk button so that the request names its
                // network. The handlers resolve it back through GetNetworkControllerByHomeId.
                sb.AppendLine($"      <button type=\"button\" class=\"btn btn-default create-hs-devices\" data-home-id=\"{network.ZWaveHomeIdAsHex}\" data-tooltip='tooltip' data-placement='top' title='Create or update all HomeSeer devices for this network'>Create/Update HS Devices</button>");
                sb.AppendLine($"      <button type=\"button\" class=\"btn btn-default convert-event-actions\" data-home-id=\"{network.ZWaveHomeIdAsHex}\" data-tooltip='tooltip' data-placement='top' title='Convert all legacy event actions for this network'>Convert Legacy Event Actions</button>");
                sb.AppendLine("    </div>");
                sb.AppendLine("  </div>");
            }
            else
            {
                sb.AppendLine($"Can't retrieve Z-Wave devices for  network {WebUtility.HtmlEncode(network.FriendlyName)} because the plugin is not connected to the Z-Wave JS Server.");
            }

            sb.AppendLine("</div>");

            return sb.ToString();
        }

        /// <summary>
        /// Renders an accordion with one card per node and skips the controller node itself.
        /// nodeCount counts only rendered cards. Example: if the only node is the controller, an
        /// empty accordion div is emitted followed by the "No Z-Wave devices found." text.
        /// CreateUpdateDevice and CreateUpdateAllDevices call this again to refresh a single
        /// network's list.
        /// </summary>
        private string BuildHtmlDeviceList(NetworkController network)
        {
            StringBuilder sb = new StringBuilder();

            int nodeCount = 0;

            // A null Nodes collection skips the accordion entirely and leaves nodeCount at zero,
            // so only the "not found" text is returned.
            if (network.ZWaveJsClient.Controller.Nodes != null)
            {
                sb.AppendLine($"<div class=\"accordion md-accordion\" id=\"accordion-device-list-{network.Id}\" role=\"tablist\" aria-multiselectable=\"true\">");

                foreach (ZWaveNode node in network.ZWaveJsClient.Controller.Nodes.AsArray())
                {
                    if (!node.isControllerNode)
                    {
                        sb.Append(BuildHtmlDeviceInformation(network, node));
                        nodeCount++;
                    }
                }

                sb.AppendLine("</div>");
            }

            if (nodeCount == 0)
            {
                sb.AppendLine("No Z-Wave devices found.");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Builds one node card. The header has a status icon, a zero-padded node id badge, the
        /// display name and a Create/Update button; the collapsible body has the details. The
        /// display name comes from the mapping's FullName when a mapping exists, otherwise from the
        /// node's GetFullName(). On an exception, the error is logged and the text appended before
        /// the failure is returned.
        /// </summary>
        private string BuildHtmlDeviceInformation(NetworkController network, ZWaveNode node)
        {
            StringBuilder sb = new StringBuilder();
            try
            {
                // Stays null when the network has no mapping for this node id.
                DeviceMapping deviceMapping = default;
                string deviceName = node.GetFullName();
                if (network.DeviceMappings.ContainsKey(node.id))
                {
                    deviceMapping = network.DeviceMappings[node.id];
                    deviceName = deviceMapping.FullName;
                }

                string hsDeviceRef = "None";
                string buttonLabel = "Create";
                // Only a positive HsDeviceRef counts as linked; 0 or a negative value keeps "None"
                // and the Create label. Example: ref 245 yields a link to /devices.html?refnum=245
                // and the label Update.
                if ((deviceMapping != null) && (deviceMapping.HsDeviceRef > 0))
                {
                    hsDeviceRef = $"<a href='/devices.html?refnum={deviceMapping.HsDeviceRef}'>{deviceMapping.HsDeviceRef}</a>";
                    buttonLabel = "Update";
                }

                sb.AppendLine($"  <div class=\"card\">");
                sb.AppendLine($"  <div class=\"card-header p-2\" role=\"tab\" id=\"header-{network.Id}-{node.id}\">");
                sb.AppendLine($"          <div class=\"d-flex align-items-center\">");

                // Device information
                sb.AppendLine($"          <div class=\"flex-grow-1\">");
                sb.AppendLine($"    <a class=\"collapsed\" data-toggle=\"collapse\" data-parent=\"#accordion-device-list-{network.Id}\" href=\"#collapse-{network.Id}-{node.id}\" " +
                                  $"aria-expanded=\"false\" aria-controls=\"collapse-{network.Id}-{node.id}\">");

                // Device label
                sb.AppendLine($"      <h5 class=\"mb-0\">");
                // An empty message means the node is ready and linked. Otherwise the same text is
                // used for the icon tooltip and for a row in the card body.
                string nodeMessage = "";
                if (node.ready)
                {
                    // The lifted comparison is false when the mapping is null, so a ready node
                    // without a mapping takes the orange warning branch.
                    if (deviceMapping?.HsDeviceRef > 0)
                    {
                        sb.AppendLine($"      <i class=\"fas fa-check fa-fw\" style=\"color: green; padding-right: 10px\" data-tooltip=\"tooltip\" data-placement=\"top\" title=\"Device is ready and managed by the plugin\"></i>");
                    }
                    else
                    {
                        nodeMessage = "Device is ready but no associated HomeSeer Device has been found. Press the create button to create one.";
                        sb.AppendLine($"      <i class=\"fas fa-exclamation-triangle fa-fw\" style=\"color: orange; padding-right: 10px\" data-tooltip=\"tooltip\" data-placement=\"top\" title=\"{nodeMessage}\"></i>");
                    }
                }
                else
                {
                    nodeMessage = "Device is not ready, make sure the device is powered on and awake, or wait for Z-Wave JS to finish interviewing it.";
                    sb.AppendLine($"      <i class=\"fas fa-question fa-fw\" style=\"color: red; padding-right: 10px\" data-tooltip=\"tooltip\" data-placement=\"top\" title=\"{nodeMessage}\"></i>");
                }

                // The D3 format pads the id to three digits, so node 7 is shown as 007; the
                // tooltip gives the unpadded id.
                sb.AppendLine($"      <span class=\"badge badge-pill badge-light\"  data-tooltip=\"tooltip\" data-placement=\"top\" title=\"Node {node.id}\">{node.id:D3}</span><span style=\"padding-left: 10px\">{WebUtility.HtmlEncode(deviceName)}</span><i class=\"fas fa-angle-down rotate-icon mr-5\"></i>");
                sb.AppendLine($"      </h5>");
                sb.AppendLine($"     </a>");

                // Device label end
                sb.AppendLine($"   </div>");
                sb.AppendLine($"          <div class=\"\">");
                // Each card's button carries the node id and the hex home ID. ReimportDevice
                // resolves the network by home ID and the mapping by node id.
                sb.AppendLine($"        <button type=\"button\" class=\"btn btn-default btn-sm waves-effect waves-light device-action\" data-device-action='reimport' " +
                              $"data-tooltip='tooltip' data-placement='top' title='{buttonLabel} HomeSeer Device' data-node-id=\"{node.id}\" data-home-id=\"{network.ZWaveHomeIdAsHex}\"> {buttonLabel} </button>");
                sb.AppendLine($"   </div>");
                sb.AppendLine($"   </div>");
                sb.AppendLine($"   </div>");

                // Collapsable content
                sb.AppendLine($"  <div id =\"collapse-{network.Id}-{node.id}\" class=\"collapse\" role=\"tabpanel\" aria-labelledby=\"header-{network.Id}-{node.id}\" " +
                              $"data-parent=\"#accordion-device-list-{network.Id}\">");
                sb.AppendLine($"      <div class=\"card-body p-2\">");

                // This row appears only when the node is not ready, or is ready but has no linked
                // HomeSeer device.
                if (!string.IsNullOrEmpty(nodeMessage))
                {
                    sb.AppendLine($"        <div class=\"row\">");
                    sb.AppendLine($"          <div class=\"col-12\">{nodeMessage}</div>");
                    sb.AppendLine($"        </div>");
                }

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Home ID:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{network.ZWaveHomeIdAsHex}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Node ID:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{node.id}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Location:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{WebUtility.HtmlEncode(node.location)}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Name:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{WebUtility.HtmlEncode(node.name)}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Manufacturer:</div>");
                // deviceConfig may be null, so each of manufacturer, description and label falls
                // back to "Unknown" before encoding.
                sb.AppendLine($"          <div class=\"col-8\">{WebUtility.HtmlEncode(node.deviceConfig?.manufacturer ?? "Unknown")}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Product:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{WebUtility.HtmlEncode(node.deviceConfig?.description ?? "Unknown")}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Product Code:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{WebUtility.HtmlEncode(node.deviceConfig?.label ?? "Unknown")}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Firmware Version:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{node.firmwareVersion}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Ready:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{(node.ready ? "Yes" : "No")}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">Status:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{node.status}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"        <div class=\"row\">");
                sb.AppendLine($"          <div class=\"col-4\">HS Device Ref:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{hsDeviceRef}</div>");
                sb.AppendLine($"        </div>");

                sb.AppendLine($"      </div>");
                sb.AppendLine($"    </div>");

                sb.AppendLine($"  </div>");
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return sb.ToString();
        }

        /// <summary>
        /// Calls CreateUpdateHsDevice on the node's mapping with the given legacy ref (0 means no
        /// conversion). It returns a success popup, a refresh of that network's device-list div and
        /// a tooltip re-init, in that order. The mapping is read through the indexer, so callers
        /// check ContainsKey first. The result code is not inspected, so the popup appears whenever
        /// the call returns without throwing.
        /// </summary>
        private List<FeaturePageAction> CreateUpdateDevice(NetworkController network, int nodeId, int legacyDeviceRef)
        {
            List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

            network.DeviceMappings[nodeId].CreateUpdateHsDevice(legacyDeviceRef, true, null, null, null);

            pageActions.Add(new FeaturePageAction("popsuccessmessage", "", $"Device and features have been created or updated for {network.DeviceMappings[nodeId].FullName}"));
            pageActions.Add(new FeaturePageAction("set_html", $"#device-list-{network.Id}", BuildHtmlDeviceList(network)));
            pageActions.Add(new FeaturePageAction("init_tooltips", "", null));

            return pageActions;
        }

        /// <summary>
        /// First step for a single node's button. A node that is not ready gets a warning.
        /// Otherwise, if a legacy device exists for this home ID and node while the mapping has no
        /// live HomeSeer device, the handler fills the hidden fields of a confirmation dialog and
        /// shows it, leaving the work to ConvertLegacyDevice. In all other cases it creates or
        /// updates the device directly with legacy ref 0.
        /// </summary>
        private JsonResponse ReimportDevice(JsonRequest request)
        {
            PageActionResponse pageActionResponse = new PageActionResponse(request);
            List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

            try
            {
                ManageDeviceJsonRequest manageDeviceRequest = new ManageDeviceJsonRequest(request);
                int nodeId = manageDeviceRequest.GetNodeId();
                string homeId = manageDeviceRequest.HomeId;
                NetworkController network = _controller.GetNetworkControllerByHomeId(homeId);

                // Comparing with true turns a null network into false, so an unknown home ID and
                // an unknown node both reach the same warning.
                if (network?.DeviceMappings.ContainsKey(nodeId) == true)
                {
                    // Look for matching legacy device
                    DeviceMapping deviceMapping = network.DeviceMappings[nodeId];
                    if (deviceMapping.ZWaveNode.ready)
                    {
                        int legacyDeviceRef = LegacyPlugin.FindLegacyDeviceRef(network.ZWaveHomeIdAsHex, nodeId);

                        // DoesRefExist is evaluated only for a positive ref. Example: legacy ref
                        // 120 with mapping ref 0 opens the dialog. Legacy ref 120 with a mapping
                        // ref 310 that still exists goes straight to update. Legacy ref 0 always
                        // goes straight to create or update.
                        if ((legacyDeviceRef > 0) && ((deviceMapping.HsDeviceRef <= 0) || !_hs.DoesRefExist(deviceMapping.HsDeviceRef)))
                        {
                            string legacyLocation1 = (string)_hs.GetPropertyByRef(legacyDeviceRef, EProperty.Location);
                            string legacyLocation2 = (string)_hs.GetPropertyByRef(legacyDeviceRef, EProperty.Location2);
                            string legacyName = (string)_hs.GetPropertyByRef(legacyDeviceRef, EProperty.Name);
                            // The label is joined as Location2, Location, Name with spaces; a null
                            // property concatenates as an empty string.
                            string legacyDeviceLabel = legacyLocation2 + " " + legacyLocation1 + " " + legacyName;

                            // The dialog's hidden fields receive the request's own node id, the
                            // home ID and the legacy ref, so the confirming request can carry them
                            // back to ConvertLegacyDevice.
                            pageActions.Add(new FeaturePageAction("set_value", "#convert-node-id", manageDeviceRequest.NodeId));
                            pageActions.Add(new FeaturePageAction("set_value", "#convert-home-id", manageDeviceRequest.HomeId));
                            pageActions.Add(new FeaturePageAction("set_value", "#convert-legacy-device-ref", legacyDeviceRef.ToString()));
                            // Encoded because it is inserted as HTML, not as a value.
                            pageActions.Add(new FeaturePageAction("set_html", "#convert-device-label", WebUtility.HtmlEncode(legacyDeviceLabel)));

                            pageActions.Add(new FeaturePageAction("show_dialog", "#convert-confirm-dialog", null));
                        }
                        else
                        {
                            pageActions.AddRange(CreateUpdateDevice(network, nodeId, 0));
                        }
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("popwarningmessage", "", $"Node {nodeId} is not ready, make sure the node is alive or wait for Z-Wave JS to finish interviewing it."));
                    }
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", $"Could not find device definition for node {nodeId}, home ID {homeId}"));
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionResponse.PageActions = pageActions;
            return pageActionResponse;
        }

        /// <summary>
        /// Second step after the single-device dialog. It reads the node id, home ID and legacy ref
        /// from the request, checks that the network and mapping exist, and creates or updates the
        /// device with that legacy ref. Node readiness is not checked here; ReimportDevice checks
        /// it before it shows the dialog.
        /// </summary>
        private JsonResponse ConvertLegacyDevice(JsonRequest request)
        {
            PageActionResponse pageActionResponse = new PageActionResponse(request);
            List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

            try
            {
                ManageDeviceJsonRequest manageDeviceRequest = new ManageDeviceJsonRequest(request);
                int nodeId = manageDeviceRequest.GetNodeId();
                string homeId = manageDeviceRequest.HomeId;
                NetworkController network = _controller.GetNetworkControllerByHomeId(homeId);

                if (network?.DeviceMappings.ContainsKey(manageDeviceRequest.GetNodeId()) == true)
                {
                    pageActions.AddRange(CreateUpdateDevice(network, manageDeviceRequest.GetNodeId(), manageDeviceRequest.GetLegacyDeviceRef()));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", $"Could not find device definition for for node {nodeId}, home ID {homeId}"));
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionResponse.PageActions = pageActions;
            return pageActionResponse;
        }

        /// <summary>
        /// Processes every mapping of one network. Each mapping has its own try block, so a failure
        /// is only logged and the rest continue; a failed node appears in no summary list. With
        /// convertLegacyDevices true, a node that has a legacy device and no live HomeSeer device
        /// is created from that legacy ref. Every other node is created or updated with ref 0.
        /// Results are sorted into lists by ECreateUpdateResult for an HTML summary, followed by a
        /// refresh of the device list and a tooltip re-init.
        /// </summary>
        private List<FeaturePageAction> CreateUpdateAllDevices(NetworkController network, bool convertLegacyDevices)
        {
            List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

            List<string> createdList = new List<string>();
            List<string> updatedList = new List<string>();
            List<string> convertedList = new List<string>();
            List<string> deadList = new List<string>();

            foreach (DeviceMapping deviceMapping in network.DeviceMappingsList)
            {
                try
                {
                    // A node that is not ready is logged to the network's log and listed as not
                    // processed, and no HomeSeer device call is made for it.
                    if (!deviceMapping.ZWaveNode.ready)
                    {
                        // We cannot create or update HS device if node is not ready because we don't know its command class and endpoints yet
                        network.LogWarning(deviceMapping.FullName + " is not ready, HS device will not be created or updated.");
                        deadList.Add(deviceMapping.FullName);
                        continue;
                    }

                    // Starts as Unknown and is overwritten by whichever branch below runs.
                    DeviceMapping.ECreateUpdateResult result = DeviceMapping.ECreateUpdateResult.Unknown;

                    if (convertLegacyDevices)
                    {
                        int legacyDeviceRef = LegacyPlugin.FindLegacyDeviceRef(network.ZWaveHomeIdAsHex, deviceMapping.NodeId);

                        // Same legacy-versus-live test as in ReimportDevice and
                        // ReimportAllDevices; changing one without the others makes the dialog
                        // decision disagree with what is done here.
                        if ((legacyDeviceRef > 0) && ((deviceMapping.HsDeviceRef <= 0) || !_hs.DoesRefExist(deviceMapping.HsDeviceRef)))
                        {
                            result = deviceMapping.CreateUpdateHsDevice(legacyDeviceRef, true, null, null, null);
                        }
                        else
                        {
                            result = deviceMapping.CreateUpdateHsDevice(0, true, null, null, null);
                        }
                    }
                    else
                    {
                        result = deviceMapping.CreateUpdateHsDevice(0, true, null, null, null);
                    }

                    switch (result)
                    {
                        case DeviceMapping.ECreateUpdateResult.ConvertedLegacy:
                            convertedList.Add(deviceMapping.FullName);
                            break;

                        case DeviceMapping.ECreateUpdateResult.Created:
                            createdList.Add(deviceMapping.FullName);
                            break;

                        case DeviceMapping.ECreateUpdateResult.Updated:
                            updatedList.Add(deviceMapping.FullName);
                            break;

                        // Unknown or any other result adds the node to no list, so it is missing
                        // from the summary.
                        default:
                            break;
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogTrace(ex.ToString());
                }
            }

            // The summary sections appear in the order converted, created, updated, not processed,
            // and each appears only when its list is non-empty. If all lists are empty, the popup
            // holds just the wrapper div.
            StringBuilder message = new StringBuilder();
            message.AppendLine("<div class='sweetalert-scroll' align='left'>");
            if (convertedList.Count > 0)
            {
                // The count picks singular or plural wording. Example: 1 gives "1 legacy device
                // has been converted:", and 3 gives "3 legacy devices have been converted:".
                message.AppendLine($"<b>{convertedList.Count} legacy device{(convertedList.Count > 1 ? "s have" : " has")} been converted:</b>");
                message.AppendLine("<ul>");
                foreach (string item in convertedList)
                {
                    message.AppendLine($"<li>{WebUtility.HtmlEncode(item)}</li>");
                }

                message.AppendLine("</ul>");
            }

            if (createdList.Count > 0)
            {
                message.AppendLine($"<b>{createdList.Count} new device{(createdList.Count > 1 ? "s have" : " has")} been created:</b>");
                message.AppendLine("<ul>");
                foreach (string item in createdList)
                {
                    message.AppendLine($"<li>{WebUtility.HtmlEncode(item)}</li>");
                }

                message.AppendLine("</ul>");
            }

            if (updatedList.Count > 0)
            {
                message.AppendLine($"<b>{updatedList.Count} device{(updatedList.Count > 1 ? "s have" : " has")} been updated:</b>");
                message.AppendLine("<ul>");
                foreach (string item in updatedList)
                {
                    message.AppendLine($"<li>{WebUtility.HtmlEncode(item)}</li>");
                }

                message.AppendLine("</ul>");
            }

            if (deadList.Count > 0)
            {
                // Lists the nodes skipped by the readiness check at the top of the loop.
                message.AppendLine($"<b>{deadList.Count} device{(deadList.Count > 1 ? "s have" : " has")} not been processed because they are either dead or not interviewed yet:</b>");
                message.AppendLine("<ul>");
                foreach (string item in deadList)
                {
                    message.AppendLine($"<li>{WebUtility.HtmlEncode(item)}</li>");
                }

                message.AppendLine("</ul>");
            }

            message.AppendLine("</div>");

            // Sent as an HTML popup, which is why each listed name is encoded above.
            pageActions.Add(new FeaturePageAction("pophtmlsuccessmessage", "", message.ToString()));
            pageActions.Add(new FeaturePageAction("set_html", $"#device-list-{network.Id}", BuildHtmlDeviceList(network)));
            pageActions.Add(new FeaturePageAction("init_tooltips", "", null));

            return pageActions;
        }

        /// <summary>
        /// First step of the bulk button. It scans the ready mappings and stops at the first one
        /// whose legacy device exists while its HomeSeer device is missing. If such a mapping is
        /// found, it shows the convert-all dialog carrying the home ID; otherwise it runs
        /// CreateUpdateAllDevices with conversion off. Example: three ready nodes where only the
        /// second has a legacy device and ref 0 show the dialog after two legacy lookups.
        /// </summary>
        private JsonResponse ReimportAllDevices(JsonRequest request)
        {
            PageActionResponse pageActionResponse = new PageActionResponse(request);
            List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

            try
            {
                bool convertLegacyDevices = false;
                ManageDeviceJsonRequest manageDeviceRequest = new ManageDeviceJsonRequest(request);
                string homeId = manageDeviceRequest.HomeId;
                NetworkController network = _controller.GetNetworkControllerByHomeId(homeId);

                // An unknown home ID leaves network null, so this loop throws; the catch below
                // turns that into a warning popup.
                foreach (DeviceMapping deviceMapping in network.DeviceMappingsList)
                {
                    if (deviceMapping.ZWaveNode.ready)
                    {
                        int legacyDeviceRef = LegacyPlugin.FindLegacyDeviceRef(network.ZWaveHomeIdAsHex, deviceMapping.NodeId);

                        if (legacyDeviceRef > 0)
                        {
                            if ((deviceMapping.HsDeviceRef <= 0) || !_hs.DoesRefExist(deviceMapping.HsDeviceRef))
                            {
                                convertLegacyDevices = true;
                                // One match is enough to require confirmation, so the scan stops
                                // here.
                                break;
                            }
                        }
                    }
                }

                if (convertLegacyDevices)
                {
                    pageActions.Add(new FeaturePageAction("set_value", "#convert-all-home-id", manageDeviceRequest.HomeId));
                    pageActions.Add(new FeaturePageAction("show_dialog", "#convert-all-confirm-dialog", null));
                }
                else
                {
                    pageActions.AddRange(CreateUpdateAllDevices(network, false));
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionResponse.PageActions = pageActions;
            return pageActionResponse;
        }

        /// <summary>
        /// Second step after the convert-all dialog. The Confirmed value, passed through
        /// Convert.ToBoolean, decides whether legacy refs are used. When it is false, every ready
        /// device is still created or updated, without conversion. A value that Convert.ToBoolean
        /// cannot parse throws, and the catch shows the error as a warning.
        /// </summary>
        private JsonResponse ConvertAllLegacyDevices(JsonRequest request)
        {
            PageActionResponse pageActionResponse = new PageActionResponse(request);
            List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

            try
            {
                ConvertAllLegacyDevicesJsonRequest convertAllLegacyDevicesJsonRequest = new ConvertAllLegacyDevicesJsonRequest(request);
                string homeId = convertAllLegacyDevicesJsonRequest.HomeId;
                NetworkController network = _controller.GetNetworkControllerByHomeId(homeId);
                pageActions.AddRange(CreateUpdateAllDevices(network, Convert.ToBoolean(convertAllLegacyDevicesJsonRequest.Confirmed)));
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionResponse.PageActions = pageActions;
            return pageActionResponse;
        }

        /// <summary>
        /// Converts the legacy event actions of the whole network named by the home ID. The boolean
        /// result selects a success or a warning popup. No device list refresh is sent.
        /// </summary>
        private JsonResponse ConvertLegacyEventActions(JsonRequest request)
        {
            PageActionResponse pageActionResponse = new PageActionResponse(request);
            List<FeaturePageAction> pageActions = new List<FeaturePageAction>();

            try
            {
                ManageDeviceJsonRequest manageDeviceRequest = new ManageDeviceJsonRequest(request);
                string homeId = manageDeviceRequest.HomeId;
                NetworkController network = _controller.GetNetworkControllerByHomeId(homeId);

                // An unknown home ID leaves network null, so this line throws and the catch
                // reports the error as a warning.
                if (LegacyPlugin.ConvertLegacyEventActions(network.ZWaveHomeIdAsHex))
                {
                    pageActions.Add(new FeaturePageAction("popsuccessmessage", "", $"Legacy Z-Wave Event Actions for network {network.FriendlyName} ({network.ZWaveHomeIdAsHex}) have been converted to work with the Z-Wave Plus plugin."));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", $"No Legacy Z-Wave Event Actions for network {network.FriendlyName} ({network.ZWaveHomeIdAsHex}) have been converted, check the logs for more information."));
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            pageActionResponse.PageActions = pageActions;
            return pageActionResponse;
        }
    }
}
