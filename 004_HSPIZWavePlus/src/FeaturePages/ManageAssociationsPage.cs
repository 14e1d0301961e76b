/*
 * Runs a step-by-step web page that lets a user view, add and remove Z-Wave associations for a
 * chosen source device or endpoint. Each browser request is routed by key to a handler. The
 * handler reads the posted values, queries the shared controller and the network for the posted
 * home id, and answers with a list of page actions: set text or HTML, init a select, advance the
 * stepper, or pop a warning. Selecting the source device loads its associations and groups into
 * instance fields, and the group, preview and apply steps then read those fields, so the steps
 * depend on that order. Every handler catches its own exceptions, logs them and returns a warning
 * action instead of failing the request.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWavePlus.ZWave;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.FeaturePages
{

    // This class handles loading and the step-by-step requests of the association management page.
    public class ManageAssociationsPage : AbstractFeaturePage
    {
        /// <summary>
        /// Associations of the most recently selected source device. SourceDeviceSelected sets this
        /// list and it is refreshed after each add or remove; the group step and the remove-option
        /// builder read it. It stays null until a source device has been loaded, so a group step
        /// run first throws and shows up as a warning.
        /// </summary>
        private List<ZWaveAssociation> _associations;
        /// <summary>
        /// Association groups of the selected source device, keyed by group id. The limit for new
        /// destinations and the group labels in the preview come from here. It is held per page
        /// instance, so it reflects whichever source device was selected last.
        /// </summary>
        private Dictionary<int, AssociationGroup> _groups;
        /// <summary>
        /// One controller shared by every page instance, taken once when the type is initialized.
        /// It supplies the device mappings across all networks and the network lookup by home id.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();
        public override string Title { get; set; } = "Manage Associations";
        public override string FileName { get; set; } = "manage-associations.html";

        // The keys for the Requests used in this plugin page.
        private const string LoadPageKey = "load-page";
        private const string SourceDeviceSelectedKey = "source-device-selected";
        private const string GroupSelectedKey = "group-selected";
        private const string DestinationDevicesSelectedKey = "destination-devices-selected";
        private const string StartAddingRemovingKey = "start-adding-removing";

        public ManageAssociationsPage() : base()
        {
            // Each of the five step requests is bound to its handler here, so a handler is
            // reachable only through the key string it is registered under.
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(SourceDeviceSelectedKey, SourceDeviceSelected);
            RegisterRequestCallback(GroupSelectedKey, GroupSelected);
            RegisterRequestCallback(DestinationDevicesSelectedKey, DestinationDevicesSelected);
            RegisterRequestCallback(StartAddingRemovingKey, StartAddingRemoving);
        }

        // This function processes the LoadPage request.
        private JsonResponse LoadPage(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                var req = new ManageAssociationsJsonRequest(request);
                // With no device mappings on any network, the stepper is hidden and only an alert
                // is shown, so no later step can start.
                if (_controller.GetAllDeviceMappingsSortedByFullName().Count() == 0)
                {
                    pageActions.Add(new FeaturePageAction("hide", "#stepper-content"));
                    pageActions.Add(new FeaturePageAction("set_text", "#alert-message", "No Z-Wave devices found."));
                    pageActions.Add(new FeaturePageAction("show", "#alert-message"));
                }
                else
                {
                    // The device select is rebuilt on every load. Passing the posted home id and
                    // source device preselects that device, so a reload keeps the user's choice.
                    pageActions.Add(new FeaturePageAction("set_html", "#device-list", BuildHtmlDeviceList(req.HomeId, req.GetSourceDevice())));
                    pageActions.Add(new FeaturePageAction("init_select", "#device-id-sl"));
                    // When the request already names a source device, the next step's response is
                    // produced inline and its actions are appended. Its associations are loaded
                    // and the stepper advances within this same response.
                    if (req.GetSourceDevice() != null)
                    {
                        // The same request is passed on, so SourceDeviceSelected reads the same
                        // posted values. The cast holds because that handler always builds a
                        // PageActionResponse.
                        var sourceDeviceSelectedResponse = (PageActionResponse)SourceDeviceSelected(request);
                        pageActions.AddRange(sourceDeviceSelectedResponse.PageActions);
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message goes to the error log and to the user; the full exception with
                // its stack trace goes to trace level.
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = pageActions;
            return response;
        }

        /// <summary>
        /// Builds the source-device select across every network. Values join the hex home id and
        /// the node id with a dash, and multi-endpoint devices add an underscore and the endpoint
        /// index. For a home id E1F2, node 5, endpoint 1 gives "E1F2-5_1", and a single-endpoint
        /// node 7 gives "E1F2-7".
        /// </summary>
        private string BuildHtmlDeviceList(string homeId, AssociationAddress srcDevice)
        {
            var sb = new StringBuilder();
            sb.AppendLine("<select class='mdb-select md-form' id='device-id-sl' searchable='Search for a device here...' required>");
            // The disabled placeholder is the selected option only when no source device was
            // posted, so the user must pick a real device.
            sb.AppendLine("<option value='-1' disabled " + (srcDevice == null ? "selected" : "") + ">Select Device</option>");
            foreach (var device in _controller.GetAllDeviceMappingsSortedByFullName())
            {
                // A multi-endpoint device gets one option per entry in its node's endpoint list
                // and no option for the device as a whole.
                if (device.IsMultiEndpoint)
                {
                    foreach (var endpoint in device.ZWaveNode.endpoints)
                    {
                        var text = string.Format("{0} Endpoint {1}", device.FullName, endpoint.index);
                        var value = $"{device.ZWaveHomeIdAsHex}-{device.NodeId}_{endpoint.index}";
                        // An endpoint option is preselected only when the home id, node id and
                        // endpoint all match the posted source. A null source makes the node and
                        // endpoint comparisons false.
                        var selected = device.ZWaveHomeIdAsHex == homeId && device.NodeId == srcDevice?.nodeId && endpoint.index == srcDevice?.endpoint;
                        sb.AppendLine("<option value='" + value + "' " + (selected ? "selected" : "") + ">" + WebUtility.HtmlEncode(text) + "</option>");
                    }
                }
                else
                {
                    // A single-endpoint option matches on home id and node id alone, so any posted
                    // endpoint is ignored.
                    sb.AppendLine(string.Format(
                        "<option value='{0}-{1}' {2}>{3}</option>",
                        device.ZWaveHomeIdAsHex,
                        device.NodeId,
                        (device.ZWaveHomeIdAsHex == homeId && device.NodeId == srcDevice?.nodeId) ? "selected" : "",
                        WebUtility.HtmlEncode(device.FullName))
                    );
                }
            }
            sb.AppendLine("</select>");
            return sb.ToString();
        }

        // This function processes the SourceDeviceSelected request.
        private JsonResponse SourceDeviceSelected(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                var req = new ManageAssociationsJsonRequest(request);
                var srcDevice = req.GetSourceDevice();
                var homeId = req.HomeId;
                var nodeId = srcDevice.nodeId;
                var network = _controller.GetNetworkControllerByHomeId(homeId);
                // A null network or an unmapped node id leads to the warning below rather than to
                // an exception.
                if (network?.DeviceMappings.ContainsKey(nodeId) == true)
                {
                    var device = network.DeviceMappings[nodeId];
                    var deviceName = device.FullName;
                    // The handler is synchronous, so the async fetch runs on the thread pool and
                    // is waited on. GetAwaiter().GetResult() rethrows the original exception, so
                    // the catch shows its own message rather than a wrapper's. A null endpoint is
                    // read as endpoint 0, and both results stay in fields for the later steps.
                    _associations = Task.Run(async () => await device.GetAllAssociations(srcDevice.endpoint ?? 0)).GetAwaiter().GetResult();
                    _groups = Task.Run(async () => await device.GetAssociationGroups(srcDevice.endpoint ?? 0)).GetAwaiter().GetResult();
                    // The device name goes into every step label that mentions the source device,
                    // so later steps need not set it again.
                    pageActions.Add(new FeaturePageAction("set_text", "#selected-device-name", deviceName));
                    pageActions.Add(new FeaturePageAction("set_text", "#s3-device-text", deviceName));
                    pageActions.Add(new FeaturePageAction("set_text", "#s4-add-device-text", deviceName));
                    pageActions.Add(new FeaturePageAction("set_text", "#s4-remove-device-text", deviceName));
                    pageActions.Add(new FeaturePageAction("set_text", "#s5-device-text", deviceName));
                    pageActions.Add(new FeaturePageAction("set_text", "#s7-device-text", deviceName));
                    // The table is filled from the fetched associations. The empty-table text is
                    // hidden either way, even when no rows result.
                    pageActions.Add(new FeaturePageAction("set_html", "#hs-association-table-body", BuildHtmlAssociationTableBody(network, _associations)));
                    pageActions.Add(new FeaturePageAction("set_html", "#hs-group-sl", BuildHtmlGroupOptions(_groups)));
                    pageActions.Add(new FeaturePageAction("init_select", "#hs-group-sl"));
                    pageActions.Add(new FeaturePageAction("hide", "#empty-table-text"));
                    // Advances the stepper to the group-selection step.
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                }
                else
                {
                    // The warning names the posted node id, so the user can see which lookup
                    // failed.
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", $"Could not find device definition for node {nodeId}"));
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

        // This function processes the GroupSelected request.
        private JsonResponse GroupSelected(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                var req = new ManageAssociationsJsonRequest(request);
                var srcDevice = req.GetSourceDevice();
                var homeId = req.HomeId;
                var network = _controller.GetNetworkControllerByHomeId(homeId);
                // The remove options list the destinations already in the chosen group, read from
                // the associations cached by SourceDeviceSelected. The add options list the
                // interface and every other device on the same network.
                pageActions.Add(new FeaturePageAction("set_html", "#hs-remove-associated-devices-sl", BuildHtmlRemoveAssociatedDeviceOptions(network, req.GetGroup())));
                pageActions.Add(new FeaturePageAction("init_select", "#hs-remove-associated-devices-sl"));
                pageActions.Add(new FeaturePageAction("set_html", "#hs-add-associated-devices-sl", BuildHtmlAddAssociatedDeviceOptions(network, srcDevice.nodeId)));
                pageActions.Add(new FeaturePageAction("init_select", "#hs-add-associated-devices-sl"));
                // Shows how many more destinations the group can take, using the cached group
                // limit and current destinations. An unknown group id throws there and ends in the
                // warning below.
                pageActions.Add(new FeaturePageAction("set_text", "#s4-add-device-max-text", GetMaxAssociationsToAdd(req.GetGroup()).ToString()));
                pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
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

        // This function processes the DestinationDevicesSelected request.
        private JsonResponse DestinationDevicesSelected(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                var req = new ManageAssociationsJsonRequest(request);
                var group = req.GetGroup();
                var isAdd = req.IsAdd();
                var destinationDevices = req.GetDestinationDevices();
                var homeId = req.HomeId;
                var network = _controller.GetNetworkControllerByHomeId(homeId);
                // Nothing is changed on the device yet; this only renders the rows to be added or
                // removed, for the user to confirm in the next step.
                pageActions.Add(new FeaturePageAction("set_html", "#hs-pre-associate-table-body", BuildHtmlPreAssociationTableBody(network, group, isAdd, destinationDevices)));
                pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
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

        // This function processes the StartAddingRemoving request.
        private JsonResponse StartAddingRemoving(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                // Re-reads every posted value rather than trusting earlier steps, except that the
                // association refresh below replaces the cached list.
                var req = new ManageAssociationsJsonRequest(request);
                var srcDevice = req.GetSourceDevice();
                var nodeId = srcDevice.nodeId;
                var group = req.GetGroup();
                var isAdd = req.IsAdd();
                var destinationDevices = req.GetDestinationDevices();
                var homeId = req.HomeId;
                var network = _controller.GetNetworkControllerByHomeId(homeId);
                if (network?.DeviceMappings.ContainsKey(nodeId) == true)
                {
                    var device = network.DeviceMappings[nodeId];
                    ZWaveJsCmdResult res;
                    if (isAdd)
                    {
                        // The posted endpoint is passed as it is, possibly null, while the refresh
                        // below reads null as endpoint 0. Destinations are sent as an array in the
                        // order they were posted.
                        res = Task.Run(async () => await device.AddAssociations(srcDevice.endpoint, group, destinationDevices.ToArray())).GetAwaiter().GetResult();
                    }
                    else
                    {
                        res = Task.Run(async () => await device.RemoveAssociations(srcDevice.endpoint, group, destinationDevices.ToArray())).GetAwaiter().GetResult();
                    }
                    // On failure, the error text from the command result is shown in the result
                    // step. The associations are still re-read below, so the table matches the
                    // device.
                    if (!res.Success)
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#s7-result-text", "Failed"));
                        pageActions.Add(new FeaturePageAction("set_text", "#s7-function-text", req.IsAdd() ? "adding associations to" : "removing associations from"));
                        pageActions.Add(new FeaturePageAction("set_text", "#s7-error-msg", res.FormatErrorMsg()));
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("set_text", "#s7-result-text", "Successfully"));
                        pageActions.Add(new FeaturePageAction("set_text", "#s7-function-text", req.IsAdd() ? "added associations to" : "removed associations from"));
                    }
                    // Associations are re-read whether the command worked or not, replacing the
                    // cached list so a following group step sees the current destinations.
                    _associations = Task.Run(async () => await device.GetAllAssociations(srcDevice.endpoint ?? 0)).GetAwaiter().GetResult();
                    pageActions.Add(new FeaturePageAction("set_html", "#hs-association-table-body", BuildHtmlAssociationTableBody(network, _associations)));
                    // Moves on to the result step.
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", $"Could not find device definition for node {nodeId}"));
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

        // Returns a user-readable string for a given association address.
        private string GetAssociationDestinationName(NetworkController network, AssociationAddress address)
        {
            string name = "";
            // Three cases are checked in order. The controller's own node is named after the
            // interface, a mapped node gets its full name, and any other node falls back to its
            // number.
            if (address.nodeId == network.ZWaveJsClient.Controller.ownNodeId)
            {
                // Associated with interface
                name = network.ZWaveJsClient.Controller.deviceConfig.GetName();
            }
            else if (network.DeviceMappings.ContainsKey(address.nodeId))
            {
                // Associated with another Z-Wave node
                var device = network.DeviceMappings[address.nodeId];
                name = device.FullName;
                // The endpoint is added only for multi-endpoint devices. Endpoint 0 is shown too,
                // since only null is skipped.
                if (device.IsMultiEndpoint && address.endpoint != null)
                {
                    name += $" Endpoint {address.endpoint}";
                }
            }
            else
            {
                // A null endpoint does not compare as greater than 0. So node 12 with a null or 0
                // endpoint reads "Node 12", and with endpoint 2 it reads "Node 12 (Endpoint 2)".
                var endpnt = address.endpoint > 0 ? $" (Endpoint {address.endpoint})" : "";
                name = $"Node {address.nodeId}{endpnt}";
            }

            return name;
        }

        // Creates HTML for a table of associations.
        private string BuildHtmlAssociationTableBody(NetworkController network, List<ZWaveAssociation> associations)
        {
            var sb = new StringBuilder();
            // The stripe flag lives outside the group loop, so shading alternates over all rows
            // rather than restarting per group. A group with two destinations followed by one with
            // one destination gives plain, shaded, plain.
            bool bgColor = false;
            foreach (var assoc in associations)
            {
                // The group name appears only in the first row of each group, so the rows below
                // read as part of it. A group with no destinations produces no row at all.
                bool associationGroupNameSet = false;
                foreach (var dest in assoc.Destinations)
                {
                    var associatedDeviceName = GetAssociationDestinationName(network, dest);
                    // An empty or missing label falls back to "Group" followed by the numeric id.
                    var associationGroupName = !string.IsNullOrEmpty(assoc.Group?.label) ? assoc.Group?.label : $"Group {assoc.GroupId}";
                    sb.AppendLine("        <tr" + (bgColor == true ? " class='hs-bg-blue-l4'" : "") + ">");
                    sb.AppendLine("            <th scope='row'>" + (associationGroupNameSet == false ? WebUtility.HtmlEncode(associationGroupName) : "") + "</th>");
                    sb.AppendLine("            <td>" + WebUtility.HtmlEncode(associatedDeviceName) + "</td>");
                    sb.AppendLine("        </tr>");
                    associationGroupNameSet = true;
                    bgColor = !bgColor;
                }
            }
            return sb.ToString();
        }


        /// <summary>
        /// Builds the group select. The disabled placeholder is preselected so a group must be
        /// chosen, and each option's value is the group id. Options follow the dictionary's
        /// enumeration order.
        /// </summary>
        private string BuildHtmlGroupOptions(Dictionary<int, AssociationGroup> groups)
        {
            var sb = new StringBuilder();
            sb.AppendLine("<option value='-1' disabled selected>Select an association group</option>");
            foreach (var group in groups)
            {
                var name = !string.IsNullOrEmpty(group.Value?.label) ? group.Value.label : $"Group {group.Key}";
                sb.AppendLine(string.Format("<option value='{0}'>{1}</option>", group.Key, WebUtility.HtmlEncode(name)));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Option values are the node id, plus an underscore and the endpoint when the destination
        /// has one. Node 9 at endpoint 0 gives "9_0", and node 9 with no endpoint gives "9". Unlike
        /// the source select, these values carry no home id.
        /// </summary>
        private string BuildHtmlRemoveAssociatedDeviceOptions(NetworkController network, int group)
        {
            var sb = new StringBuilder();
            // Reads the list cached by the last source selection. Every entry whose group id
            // matches contributes all its destinations.
            foreach (var assoc in _associations)
            {
                if (group == assoc.GroupId)
                {
                    foreach (var dest in assoc.Destinations)
                    {
                        var name = GetAssociationDestinationName(network, dest);
                        var val = $"{dest.nodeId}";
                        if (dest.endpoint != null)
                        {
                            val += $"_{dest.endpoint}";
                        }
                        sb.AppendLine("<option value='" + val + "'>" + WebUtility.HtmlEncode(name) + "</option>");
                    }

                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Lists every device of this network except the source node. Only the node id is compared,
        /// so all endpoints of the source are excluded as well. Values use the same node or
        /// node_endpoint form as the remove options, and the interface's value is the controller's
        /// own node id.
        /// </summary>
        private string BuildHtmlAddAssociatedDeviceOptions(NetworkController network, int nodeId)
        {
            var sb = new StringBuilder();
            // Start by adding the Z-Wave USB adapter as an option, since all controllers will have that.
            sb.AppendLine(string.Format("<option value='{0}'>Interface {1}</option>", network.ZWaveJsClient.Controller.ownNodeId, WebUtility.HtmlEncode(network.ZWaveJsClient.Controller.deviceConfig.GetName())));
            foreach (var device in network.GetDeviceMappingsSortedByFullName())
            {
                // Do not show the source device as an option.
                if (device.NodeId != nodeId)
                {
                    if (device.IsMultiEndpoint)
                    {
                        foreach (var endpoint in device.ZWaveNode.endpoints)
                        {
                            var text = string.Format("{0} Endpoint {1}", device.FullName, endpoint.index);
                            var value = $"{device.NodeId}_{endpoint.index}";
                            sb.AppendLine("<option value='" + value + "'>" + WebUtility.HtmlEncode(text) + "</option>");
                        }
                    }
                    else
                    {
                        var text = device.FullName;
                        var value = $"{device.NodeId}";
                        sb.AppendLine("<option value='" + value + "'>" + WebUtility.HtmlEncode(text) + "</option>");
                    }
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Free slots are the group's maxNodes minus the destinations already in it, so a limit of
        /// 5 with 2 destinations gives 3. Only the first association entry with that group id is
        /// subtracted. A group id missing from the cached groups throws KeyNotFoundException.
        /// </summary>
        private int GetMaxAssociationsToAdd(int group)
        {
            int result = _groups[group].maxNodes;
            foreach (var assoc in _associations)
            {
                if (assoc.GroupId == group)
                {
                    result -= assoc.Destinations.Length;
                    break;
                }
            }

            return result;
        }

        /// <summary>
        /// Each posted destination becomes one row, green for add and red for remove, and the group
        /// name fills only the first row. Unlike the group step, a group id missing from the cache
        /// just falls back to "Group" and its number.
        /// </summary>
        private string BuildHtmlPreAssociationTableBody(NetworkController network, int group, bool isAdd, List<AssociationAddress> destinationDevices)
        {
            var sb = new StringBuilder();
            bool associationGroupNameSet = false;
            foreach (var dest in destinationDevices)
            {
                var name = GetAssociationDestinationName(network, dest);

                var associationGroup = _groups.ContainsKey(group) ? _groups[group] : null;
                var associationGroupName = !string.IsNullOrEmpty(associationGroup?.label) ? associationGroup?.label : $"Group {group}";
                sb.AppendLine("        <tr class='" + (isAdd ? "hs-bg-green-l4" : "hs-bg-red-l4") + "'>");
                sb.AppendLine("            <th scope='row'>" + (associationGroupNameSet == false ? WebUtility.HtmlEncode(associationGroupName) : "") + "</th>");
                sb.AppendLine("            <td>" + WebUtility.HtmlEncode(name) + "</td>");
                sb.AppendLine("        </tr>");
                associationGroupNameSet = true;
            }
            return sb.ToString();
        }
    }

    /// <summary>
    /// Wraps a JsonRequest for device pages and refuses to build unless both a node id and a home
    /// id were posted. The legacy device reference is not required.
    /// </summary>
    public class ManageDeviceJsonRequest : JsonRequest
    {
        protected const string NodeIdKey = "node-id";
        protected const string HomeIdKey = "home-id";
        protected const string LegacyDeviceRefKey = "legacy-device-ref";

        /// <summary>
        /// The node id of the device, as sent in the custom JSON request.
        /// </summary>
        public string NodeId { get => Get(NodeIdKey); private set => Put(NodeIdKey, value); }
        public string HomeId { get => Get(HomeIdKey); private set => Put(HomeIdKey, value); }
        public string LegacyDeviceRef { get => Get(LegacyDeviceRefKey); private set => Put(LegacyDeviceRefKey, value); }

        public ManageDeviceJsonRequest(JsonRequest request) : base(request)
        {
            // A missing key throws KeyNotFoundException from the constructor, before any property
            // is read.
            if (!request.Contains(NodeIdKey))
            {
                throw new KeyNotFoundException("node-id key not found in data");
            }
            if (!request.Contains(HomeIdKey))
            {
                throw new KeyNotFoundException("home-id key not found in data");
            }
        }

        /// <summary>
        /// Get the node id from the custom JSON request.
        /// </summary>
        /// <returns> The node id as an int</returns>
        public int GetNodeId()
        {
            // Convert.ToInt32 parses the text with the current culture. Non-numeric text throws
            // FormatException, and a null string gives 0.
            return Convert.ToInt32(NodeId);
        }

        public int GetLegacyDeviceRef()
        {
            // The constructor does not check this key, so a null value converts to 0 here rather
            // than throwing.
            return Convert.ToInt32(LegacyDeviceRef);
        }
    }
}
