/*
 * Serves a plugin feature page that lists the Zigbee2MQTT client's devices and groups as HTML
 * accordion cards, and handles page requests to remove a device or to create or update the
 * HomeSeer devices tied to a device or group. The constructor binds four request keys to handlers,
 * and each handler answers with page actions (set_html, init_tooltips, popup messages) or, for
 * removal, a plain JsonResponse. The list builders join the client's devices and groups with the
 * controller's device and group mappings to show the HS device reference and to pick the Create or
 * Update button label. RemoveDevice sends a remove command and then blocks on a reset event.
 * DeviceRemovedEventHandler signals that event when the controller reports the address stored in
 * _ieeeAddressOfDeviceBeingRemoved, so the two methods share both fields.
 */
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Web;


namespace HSPI_ZigbeePlus.FeaturePages
{
    /// <summary>
    /// Every handler and builder reads from the one Controller instance. The builders return HTML
    /// fragments that the handlers place into the page elements #device-list and #group-list.
    /// </summary>
    class ManageDevicesPage : AbstractFeaturePage
    {
        /// <summary>
        /// Fetched once when the page is constructed. The client, both mapping dictionaries, the
        /// remove command and the removal event are all reached through it.
        /// </summary>
        private Controller _controller = Controller.GetInstance();
        /// <summary>
        /// RemoveDevice creates a new one for each removal and disposes it in its finally block,
        /// and DeviceRemovedEventHandler sets it. The field holds only the most recent event.
        /// </summary>
        private ManualResetEvent _deviceRemovedEvent;
        /// <summary>
        /// The handler compares incoming removal events against this address. It is assigned before
        /// the remove command is sent, so a removal reported straight away can still match.
        /// </summary>
        private string _ieeeAddressOfDeviceBeingRemoved;

        public override string FileName { get; set; } = "manage-devices.html";
        public override string Title { get; set; } = "Manage Zigbee Devices";

        /// <summary>
        /// Request keys registered in the constructor. Each key selects exactly one of the private
        /// handlers below.
        /// </summary>
        private const string LoadPageKey = "load-page";
        private const string RemoveDeviceKey = "remove-device";
        private const string ReimportDeviceKey = "reimport-device";
        private const string ReimportGroupKey = "reimport-group";


        public ManageDevicesPage()
        {
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(RemoveDeviceKey, RemoveDevice);
            RegisterRequestCallback(ReimportDeviceKey, ReimportDevice);
            RegisterRequestCallback(ReimportGroupKey, ReimportGroup);
        }

        /// <summary>
        /// Returns up to three actions in this order: the device list into #device-list, the group
        /// list into #group-list, then init_tooltips. If a builder throws, any actions added before
        /// the throw are kept and a warning popup with the exception message is appended.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);

            List<FeaturePageAction> actions = new List<FeaturePageAction>();

            try
            {
                actions.Add(new FeaturePageAction("set_html", "#device-list", BuildHtmlDeviceList()));
                actions.Add(new FeaturePageAction("set_html", "#group-list", BuildHtmlGroupList()));
                // Comes after both set_html actions so that it acts on the buttons with
                // data-tooltip attributes that were just inserted.
                actions.Add(new FeaturePageAction("init_tooltips"));
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
        
            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// For a supported device with a definition, links the model name to the device's page on
        /// the Zigbee2MQTT site and opens it in a new tab. Otherwise it returns the HTML-encoded
        /// model name, or "Unknown" when there is no definition.
        /// </summary>
        private string BuildDeviceModelLink(Zigbee2MqttNet.Models.Devices.Device device)
        {
            if (device.Supported && device.Definition != null)
            {
                string baseUri = "https://www.zigbee2mqtt.io/devices/";
                // Each space, slash and colon becomes an underscore before URL encoding. For
                // example, model "AB 1/2:3" becomes "AB_1_2_3", so the link ends in
                // "AB_1_2_3.html" while the link text stays "AB 1/2:3", HTML-encoded.
                string modelValue = device.Definition.Model.Replace(' ', '_').Replace('/', '_').Replace(':', '_');

                string link = baseUri + HttpUtility.UrlEncode(modelValue) + ".html";

                return "<a href='" + link + "' target='_blank'>" + HttpUtility.HtmlEncode(device.Definition?.Model ?? "Unknown") + "</a>";
            }

            return HttpUtility.HtmlEncode(device.Definition?.Model ?? "Unknown");
        }

        /// <summary>
        /// Builds an accordion with one card per device that is not the coordinator. It falls back
        /// to plain text when there are no such devices or when the client is null.
        /// </summary>
        private string BuildHtmlDeviceList()
        {
            StringBuilder sb = new StringBuilder();

            if (_controller.Zigbee2MqttClient != null)
            {
                var devicesFound = 0;

                if (_controller.Zigbee2MqttClient.Devices != null)
                {
                    sb.AppendLine("<div class=\"accordion md-accordion\" id=\"accordion-device-list\" role=\"tablist\" aria-multiselectable=\"true\">");

                    foreach (var dev in _controller.Zigbee2MqttClient.Devices)
                    {
                        // The coordinator gets no card and is not counted. A network that holds
                        // only the coordinator therefore shows an empty accordion followed by the
                        // "No Zigbee devices found." text.
                        if (dev.Type != "Coordinator")
                        {
                            // BuildHtmlDeviceInformation catches its own exceptions. A failing
                            // device yields only the markup written before the error, and the
                            // remaining devices still render.
                            sb.Append(BuildHtmlDeviceInformation(dev));

                            devicesFound++;
                        }
                    }

                    sb.AppendLine("</div>");
                }

                // Reached with zero both when Devices is null (no accordion is written) and when
                // every entry was skipped.
                if (devicesFound == 0)
                {
                    sb.AppendLine("No Zigbee devices found.");
                }
            }
            else
            {
                sb.AppendLine("Can't retrieve Zigbee devices because MQTT client is not initialized.");
            }

            return sb.ToString();
        }
        
        /// <summary>
        /// Same layout as the device list, but no group is filtered out, so every group gets a card
        /// and is counted.
        /// </summary>
        private string BuildHtmlGroupList()
        {
            StringBuilder sb = new StringBuilder();

            if (_controller.Zigbee2MqttClient != null)
            {
                var groupsFound = 0;

                if (_controller.Zigbee2MqttClient.Groups != null)
                {
                    sb.AppendLine("<div class=\"accordion md-accordion\" id=\"accordion-group-list\" role=\"tablist\" aria-multiselectable=\"true\">");

                    foreach (var group in _controller.Zigbee2MqttClient.Groups)
                    {
                        sb.Append(BuildHtmlGroupInformation(group));

                        groupsFound++;
                    }

                    sb.AppendLine("</div>");
                }

                if (groupsFound == 0)
                {
                    sb.AppendLine("No groups found.");
                }
            }
            else
            {
                sb.AppendLine("Can't retrieve groups because MQTT client is not initialized.");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Builds one collapsible card keyed by the device's IEEE address, with a header, a body of
        /// label/value rows, the HS device reference and two action buttons.
        /// </summary>
        private string BuildHtmlDeviceInformation(Zigbee2MqttNet.Models.Devices.Device dev)
        {
            StringBuilder sb = new StringBuilder();

            try
            {
                HSPI_ZigbeePlus.DeviceMappings.DeviceMapping mapping = null;
                // friendlyName resolves in this order: the mapping's Name, then "Manufacturer
                // ModelId" trimmed, then the Zigbee2MQTT friendly name. With Manufacturer null and
                // ModelId "X", concatenation gives " X" and Trim leaves "X". Only the Remove
                // button's data-name uses this value.
                string friendlyName = dev.FriendlyName;
                
                if (_controller.DeviceMappings.ContainsKey(dev.IeeeAddress))
                {
                    mapping = _controller.DeviceMappings[dev.IeeeAddress];
                    friendlyName = mapping.Name;
                }
                else if (!String.IsNullOrEmpty(dev.Manufacturer) || !String.IsNullOrEmpty(dev.ModelId))
                {
                    friendlyName = (dev.Manufacturer + ' ' + dev.ModelId).Trim();
                }

                sb.AppendLine("  <div class=\"card\">");

                sb.AppendLine("  <div class=\"card-header\" role=\"tab\" id=\"header-" + dev.IeeeAddress + "\">");
                sb.AppendLine("    <a class=\"collapsed\" data-toggle=\"collapse\" data-parent=\"#accordion-device-list\" href=\"#collapse-" + dev.IeeeAddress + "\" aria-expanded=\"false\" aria-controls=\"collapse-" + dev.IeeeAddress + "\">");
                sb.AppendLine("      <h5 class=\"mb-0\">");
                // The card title uses the mapping name or the Zigbee2MQTT friendly name. It skips
                // the manufacturer/model fallback used for friendlyName.
                sb.AppendLine("      " + HttpUtility.HtmlEncode(mapping?.Name ?? dev.FriendlyName) + "<i class=\"fas fa-angle-down rotate-icon\"></i>");
                sb.AppendLine("      </h5>");
                sb.AppendLine("     </a>");
                sb.AppendLine("   </div>");

                // The id "collapse-<address>" matches the header link's href and aria-controls so
                // that clicking the header toggles this panel. data-parent ties the card to the
                // device accordion.
                sb.AppendLine("  <div id =\"collapse-" + dev.IeeeAddress + "\" class=\"collapse\" role=\"tabpanel\" aria-labelledby=\"header-" + dev.IeeeAddress + "\" data-parent=\"#accordion-device-list\">");
                sb.AppendLine("      <div class=\"card-body\">");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Description:</div>");
                // When Definition is null the null-conditional yields null, and this cell, like
                // the Manufacturer cell, is left empty.
                sb.AppendLine("          <div class=\"col-8\">" + HttpUtility.HtmlEncode(dev.Definition?.Description) + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Manufacturer:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + HttpUtility.HtmlEncode(dev.Definition?.Vendor) + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Model:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + BuildDeviceModelLink(dev) + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Device Type:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + HttpUtility.HtmlEncode(dev.Type) + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Zigbee2MQTT Friendly Name:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + HttpUtility.HtmlEncode(dev.FriendlyName) + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">IEEE Address:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + HttpUtility.HtmlEncode(dev.IeeeAddress) + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Network Address:</div>");
                // Formatted as four uppercase hex digits. For example, 4660 renders as "0x1234"
                // and 10 as "0x000A".
                sb.AppendLine("          <div class=\"col-8\">0x" + dev.NetworkAddress.ToString("X4") + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Firmware Version:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + HttpUtility.HtmlEncode(dev.SoftwareBuildId) + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Power:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + HttpUtility.HtmlEncode(dev.PowerSource) + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Supported:</div>");
                // The bool is written directly, so it shows as "True" or "False".
                sb.AppendLine($"          <div class=\"col-8\">{dev.Supported}</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">Interwiew Completed:</div>");
                sb.AppendLine($"          <div class=\"col-8\">{dev.InterviewCompleted}</div>");
                sb.AppendLine("        </div>");

                // A link and the "Update" label appear only when a mapping exists with a positive
                // HsDeviceRef. With no mapping, or a reference of 0, the cell shows "None" and the
                // button says "Create".
                var hsDeviceRef = "None";
                var discoverButtonText = "Create";
                if (mapping != null && mapping.HsDeviceRef > 0)
                {
                    hsDeviceRef = $"<a href='/devices.html?refnum={mapping.HsDeviceRef}'>{mapping.HsDeviceRef}</a>";
                    discoverButtonText = "Update";
                }

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">HS Device Ref:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + hsDeviceRef + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col d-flex justify-content-start\">");

                // Opens the #remove-dialog modal. The device address and the friendlyName chosen
                // above travel in data attributes.
                sb.AppendLine("        <button type=\"button\" class=\"btn btn-danger waves-effect waves-light device-action\" data-toggle='modal' data-target='#remove-dialog' data-tooltip='tooltip' data-placement='top' title='Remove Device from Network' data-ieee-address=\"" + dev.IeeeAddress + "\" data-name=\"" + HttpUtility.HtmlEncode(friendlyName) + "\"> Remove </button>");
                // Carries data-device-action='reimport' and the device address, which
                // ReimportDevice later reads back as the device's IEEE address.
                sb.AppendLine("        <button type=\"button\" class=\"btn btn-default waves-effect waves-light device-action\" data-device-action='reimport' data-tooltip='tooltip' data-placement='top' title='" + discoverButtonText + " HomeSeer Devices' data-ieee-address=\"" + dev.IeeeAddress + "\"> " + discoverButtonText + " HS Device </button>");

                sb.AppendLine("          </div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("      </div>");
                sb.AppendLine("    </div>");
                sb.AppendLine("  </div>");
            }
            catch (Exception ex)
            {
                // The error is logged and not rethrown. The method still returns whatever markup
                // was appended before the exception.
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return sb.ToString();
        }

        /// <summary>
        /// Builds one collapsible card keyed by the group's Id, in the same structure as the device
        /// card but with only the ID and HS device reference rows.
        /// </summary>
        private string BuildHtmlGroupInformation(Zigbee2MqttNet.Models.Group group)
        {
            StringBuilder sb = new StringBuilder();

            try
            {
                HSPI_ZigbeePlus.DeviceMappings.GroupMapping mapping = null;

                // The mapping is looked up by the same Id that ReimportGroup receives in the
                // group-id request field.
                if (_controller.GroupMappings.ContainsKey(group.Id))
                {
                    mapping = _controller.GroupMappings[group.Id];
                }

                sb.AppendLine("  <div class=\"card\">");

                sb.AppendLine("  <div class=\"card-header\" role=\"tab\" id=\"header-" + group.Id + "\">");
                sb.AppendLine("    <a class=\"collapsed\" data-toggle=\"collapse\" data-parent=\"#accordion-group-list\" href=\"#collapse-" + group.Id + "\" aria-expanded=\"false\" aria-controls=\"collapse-" + group.Id + "\">");
                sb.AppendLine("      <h5 class=\"mb-0\">");
                sb.AppendLine("      " + HttpUtility.HtmlEncode(group.FriendlyName) + "<i class=\"fas fa-angle-down rotate-icon\"></i>");
                sb.AppendLine("      </h5>");
                sb.AppendLine("     </a>");
                sb.AppendLine("   </div>");

                sb.AppendLine("  <div id =\"collapse-" + group.Id + "\" class=\"collapse\" role=\"tabpanel\" aria-labelledby=\"header-" + group.Id + "\" data-parent=\"#accordion-group-list\">");
                sb.AppendLine("      <div class=\"card-body\">");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">ID:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + group.Id + "</div>");
                sb.AppendLine("        </div>");
                
                var hsDeviceRef = "None";
                var discoverButtonText = "Create";
                // Same rule as for devices: only a mapping with a positive HsDeviceRef yields a
                // link and the "Update" label.
                if (mapping != null && mapping.HsDeviceRef > 0)
                {
                    hsDeviceRef = $"<a href='/devices.html?refnum={mapping.HsDeviceRef}'>{mapping.HsDeviceRef}</a>";
                    discoverButtonText = "Update";
                }

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col-4\">HS Device Ref:</div>");
                sb.AppendLine("          <div class=\"col-8\">" + hsDeviceRef + "</div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("        <div class=\"row\">");
                sb.AppendLine("          <div class=\"col d-flex justify-content-start\">");

                // data-group-id carries the Id that ManageGroupJsonRequest exposes as GroupId.
                sb.AppendLine("        <button type=\"button\" class=\"btn btn-default waves-effect waves-light group-action\" data-group-action='reimport' data-tooltip='tooltip' data-placement='top' title='" + discoverButtonText + " HomeSeer Devices' data-group-id=\"" + group.Id + "\"> " + discoverButtonText + " HS Device </button>");

                sb.AppendLine("          </div>");
                sb.AppendLine("        </div>");

                sb.AppendLine("      </div>");
                sb.AppendLine("    </div>");
                sb.AppendLine("  </div>");
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return sb.ToString();
        }

        /// <summary>
        /// Calls CreateUpdateHsDevice(true) on the mapping for the requested IEEE address. On
        /// success it shows a popup, re-renders the device list and reinitialises tooltips. An
        /// unknown address produces only a warning, and the list is not refreshed.
        /// </summary>
        private JsonResponse ReimportDevice(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);

            List<FeaturePageAction> actions = new List<FeaturePageAction>();

            try
            {
                // Constructing the request wrapper can throw. The catch below turns any exception
                // into a warning popup showing its message.
                var manageDeviceRequest = new ManageDeviceJsonRequest(request);

                if (_controller.DeviceMappings.ContainsKey(manageDeviceRequest.DeviceIeeeAddress))
                {
                    _controller.DeviceMappings[manageDeviceRequest.DeviceIeeeAddress].CreateUpdateHsDevice(true);

                    actions.Add(new FeaturePageAction("popsuccessmessage", "", "Device and features have been created or updated for " + _controller.DeviceMappings[manageDeviceRequest.DeviceIeeeAddress].Name));

                    // The list is rebuilt so that the new HS device reference link and the
                    // "Update" label appear without a page reload.
                    actions.Add(new FeaturePageAction("set_html", "#device-list", BuildHtmlDeviceList()));
                    actions.Add(new FeaturePageAction("init_tooltips"));
                }
                else
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", "Could not find device definition for " + manageDeviceRequest.DeviceIeeeAddress));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
        
            response.PageActions = actions;
            return response;
        }

        
        /// <summary>
        /// The group counterpart of ReimportDevice. A request without a group-id field makes
        /// ManageGroupJsonRequest throw KeyNotFoundException, which comes back as a warning popup
        /// reading "group-id key not found in data".
        /// </summary>
        private JsonResponse ReimportGroup(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);

            List<FeaturePageAction> actions = new List<FeaturePageAction>();

            try
            {
                var manageGroupRequest = new ManageGroupJsonRequest(request);

                if (_controller.GroupMappings.ContainsKey(manageGroupRequest.GroupId))
                {
                    _controller.GroupMappings[manageGroupRequest.GroupId].CreateUpdateHsDevice(true);

                    // The popup names the group by the mapping's FriendlyName.
                    actions.Add(new FeaturePageAction("popsuccessmessage", "", "Device and features have been created or updated for " + _controller.GroupMappings[manageGroupRequest.GroupId].FriendlyName));

                    // Only the group list is refreshed. The device list is left as it was.
                    actions.Add(new FeaturePageAction("set_html", "#group-list", BuildHtmlGroupList()));
                    actions.Add(new FeaturePageAction("init_tooltips"));
                }
                else
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", "Could not find group with ID=" + manageGroupRequest.GroupId));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }
        
            response.PageActions = actions;
            return response;
        }
        
        
        /// <summary>
        /// Runs synchronously and can block the calling request for up to 45 seconds. The result is
        /// a plain JsonResponse with a message in Response, and every failure path also puts
        /// "error"="true". The finally block unsubscribes the handler and disposes the event on
        /// every path.
        /// </summary>
        private JsonResponse RemoveDevice(JsonRequest request)
        {
            JsonResponse response = new JsonResponse(request, "");
            try
            {
                // Subscribing before the command is sent means a removal reported immediately
                // afterwards is not missed.
                _controller.DeviceRemovedEvent += this.DeviceRemovedEventHandler;
                
                var manageDeviceRequest = new ManageDeviceJsonRequest(request);
                    
                // Create this AFTER we've subscribed to the event we're waiting for
                _deviceRemovedEvent = new ManualResetEvent(false);

                // Stored before the command is sent, because the handler compares against this
                // field.
                _ieeeAddressOfDeviceBeingRemoved = manageDeviceRequest.DeviceIeeeAddress;

                // The force-remove and block-joining flags pass straight from the request. A false
                // return ends with an error and no wait. On a true return, WaitOne(45000) waits up
                // to 45 seconds for the handler to set the event.
                if (_controller.SendRemoveDeviceCommand(manageDeviceRequest.DeviceIeeeAddress, manageDeviceRequest.IsForceRemove(), manageDeviceRequest.IsBlockJoining()))
                {
                    // We can only wait so long. Z2M will keep trying to remove the device and then forget the device trying to
                    // contact it but the device may not perform the factory reset until it's reachable again.
                    if (_deviceRemovedEvent.WaitOne(45000))
                    {
                        // Reached only when the handler set the event before the timeout elapsed.
                        response.Response = "Successfully removed device.";
                    }
                    else
                    {
                        // The wait expired without a matching removal event.
                        response.Response = "Device removal process timed out. Please try again.";
                        response.Put("error", "true");
                    }
                }
                else
                {
                    response.Response = "Failed to send 'Remove Device' command";
                    response.Put("error", "true");
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());

                response.Response = "Unexpected error while trying to remove the device. Please try again. (" + ex.Message + ")";
                response.Put("error", "true");
            }
            finally
            {
                // Unsubscribing stops this page from reacting to later removals. The
                // null-conditional covers the case where no event was ever created because an
                // exception was thrown earlier.
                _controller.DeviceRemovedEvent -= this.DeviceRemovedEventHandler;
                _deviceRemovedEvent?.Dispose();
            }
            return response;
        }


        /// <summary>
        /// Runs when the controller raises its removal event and sets the reset event only when the
        /// reported address equals the one being removed, which wakes RemoveDevice. Events for any
        /// other address are ignored.
        /// </summary>
        private void DeviceRemovedEventHandler(object sender, Controller.DeviceRemovedEventArgs e)
        {
            try {
                if (e?.IeeeAddress == _ieeeAddressOfDeviceBeingRemoved)
                {
                    _deviceRemovedEvent.Set();
                }
            }
            catch(Exception ex)
            {
                // Exceptions are logged here and not passed back to whatever raised the event.
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }
    }
}
