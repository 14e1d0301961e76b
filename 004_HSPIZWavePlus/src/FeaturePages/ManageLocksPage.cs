/*
 * Renders a "Manage Locks" page that lists every lock on the enabled Z-Wave networks and lets the
 * user create, edit, delete and reload each lock's user codes. The constructor pairs six request
 * keys with handler methods. Every handler except LoadPage wraps the incoming request in a
 * ManageLocksJsonRequest, which throws unless home-id and node-id are present. It then finds the
 * network by home id and the device by node id, and runs the device's async call synchronously
 * with Task.Run(...).GetAwaiter().GetResult(). Each handler returns a list of page actions; errors
 * become a popwarningmessage, and successful changes re-render #locks_div through
 * BuildHtmlForLocks.
 */
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// Custom feature page to help user manage lock devices
    /// </summary>
    internal class ManageLocksPage : AbstractFeaturePage
    {
        #region Private Constant Data Members.
        /// <summary>
        /// Each of the six request keys below is passed to RegisterRequestCallback in the
        /// constructor together with exactly one handler; this one is paired with LoadPage.
        /// </summary>
        private const string LoadPageKey = "load-page";

        /// <summary>
        /// Paired with ShowCreateCodeDialog, which fills in and opens the new-code dialog for one
        /// lock.
        /// </summary>
        private const string ShowCreateCodeDialogKey = "show-create-code-dialog";

        /// <summary>
        /// Paired with ReloadCodes, which asks the lock to refresh its USER_CODE values and then
        /// re-renders all lock panels.
        /// </summary>
        private const string ReloadCodesKey = "reload-codes";

        /// <summary>
        /// CreateCode and UpdateCode both call SetUserCode with the same arguments; they differ
        /// only in which dialog and save button they reset.
        /// </summary>
        private const string CreateCodeKey = "create-code";

        private const string UpdateCodeKey = "update-code";

        /// <summary>
        /// Paired with DeleteCode, which clears the code ID taken from the request.
        /// </summary>
        private const string DeleteCodeKey = "delete-code";
        #endregion

        #region Private Members
        /// <summary>
        /// Fetched once when the type is initialised and shared by all instances; every handler
        /// resolves networks through it.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();
        #endregion

        #region Public Properties 
        /// <summary>
        /// Title of the page, defaulting to "Manage Locks".
        /// </summary>
        public override string Title { get; set; } = "Manage Locks";

        /// <summary>
        /// Name of the HTML file that this page's responses act on, defaulting to
        /// "manage-locks.html".
        /// </summary>
        public override string FileName { get; set; } = "manage-locks.html";
        #endregion

        #region Public Methods

        /// <summary>
        /// Registration happens once per instance, so the handlers are available as soon as the
        /// page object exists.
        /// </summary>
        public ManageLocksPage() : base()
        {
            // LoadPage takes no arguments from the request beyond what PageActionResponse needs;
            // it renders every lock.
            RegisterRequestCallback(LoadPageKey, LoadPage);

            RegisterRequestCallback(ShowCreateCodeDialogKey, ShowCreateCodeDialog);

            RegisterRequestCallback(ReloadCodesKey, ReloadCodes);

            RegisterRequestCallback(CreateCodeKey, CreateCode);

            RegisterRequestCallback(UpdateCodeKey, UpdateCode);

            RegisterRequestCallback(DeleteCodeKey, DeleteCode);
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Returns a <see cref="JsonResponse"/> containing all locks managed by the plugin.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            // The response is built from the request, and its PageActions are assigned at the end
            // of the method.
            var pageActionResponse = new PageActionResponse(request);
            var pageActionList = new List<FeaturePageAction>();

            try
            {
                // set_html replaces the contents of #locks_div with the panels for all locks in a
                // single action.
                pageActionList.Add(new FeaturePageAction("set_html", "#locks_div", BuildHtmlForLocks()));

            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());

                // On failure the exception message is shown in a warning popup instead of the lock
                // list, so the response still carries exactly one action.
                pageActionList.Add(new FeaturePageAction("popwarningmessage", "", e.Message));
            }

            // Whether rendering succeeds or fails, the list handed back holds one action.
            pageActionResponse.PageActions = pageActionList;
            return pageActionResponse;
        }

        /// <summary>
        /// Builds the HTML to display all lock codes
        /// </summary>
        private string BuildHtmlForLocks()
        {
            // GetLockDevices always returns a list, possibly empty, so the null-conditional only
            // guards the count check; with 0 devices the text fallback below is used.
            var deviceMappings = GetLockDevices();
            if (deviceMappings?.Count > 0)
            {
                var sb = new StringBuilder();
                foreach (var mapping in deviceMappings)
                {
                    // BuildHtmlForOneLock catches its own exceptions, so one failing lock does not
                    // stop the remaining locks from being rendered.
                    sb.Append(BuildHtmlForOneLock(mapping));
                }

                return sb.ToString();
            }

            // Plain text, not markup, when no device passes the filter in GetLockDevices.
            return "No Lock devices found";
        }

        /// <summary>
        /// Builds the HTML to display one lock codes
        /// </summary>
        private string BuildHtmlForOneLock(DeviceMapping lockDevice)
        {
            // If an exception is thrown midway, whatever has already been appended is what gets
            // returned.
            var sb = new StringBuilder();

            try
            {
                // Get Codes
                var userCodes = Task.Run(async () => { return await lockDevice.GetAllUserCodes(); }).GetAwaiter().GetResult();
                // Only Enabled and Disabled codes count as configured and appear in the table;
                // Available slots are left out here and are offered by ShowCreateCodeDialog
                // instead.
                var configuredCodes = new List<LockUserCode>();
                foreach (var code in userCodes.Values)
                {
                    if (code.Status == LockUserCode.EUserCodeStatus.Enabled ||
                        code.Status == LockUserCode.EUserCodeStatus.Disabled)
                    {
                        configuredCodes.Add(code);
                    }
                }

                // Format location and show
                var location = WebUtility.HtmlEncode((Controller.GetInstance().Location1DisplayFirst)
                    ? lockDevice.HsDeviceLocation + " | " + lockDevice.HsDeviceLocation2
                    : lockDevice.HsDeviceLocation2 + " | " + lockDevice.HsDeviceLocation);
                // HtmlEncode also escapes quote characters, so the encoded location and name can
                // sit inside the double-quoted data-* attributes further down.
                var shortName = WebUtility.HtmlEncode(lockDevice.ShortName);

                // Opens the outer panel div and the bordered inner div; both are closed at the end
                // of the try block.
                sb.AppendLine("<div class=\"device_panel_outter_div col-md-6 col-sm-12\">");
                sb.AppendLine("<div class=\"rounded border device_panel_border shadow device_panel p-2\">");
                sb.AppendLine($"<div class=\"row mx-1 py-1 no-gutters device_panel_location_text\">{location}</div>");
                sb.AppendLine("<div class=\"row mx-1 no-gutters\">");
                sb.AppendLine("<div class=\"device_list_name_text\">");
                // Links the lock's name to the devices page using its HomeSeer reference number.
                sb.AppendLine($"<a href=\"../devices.html?refnum={lockDevice.HsDeviceRef}\">{shortName}</a>");
                sb.AppendLine("</div>");
                sb.AppendLine("</div>");

                // Lock codes
                sb.AppendLine("<div class=\"h-divider\"></div>");
                // The table header and rows are produced only when at least one code is Enabled or
                // Disabled.
                if (configuredCodes.Count > 0)
                {
                    sb.AppendLine("<div class=\"streakhs grey lighten-2 px-2\">Lock Codes</div>");


                    sb.AppendLine("<div class=\"fa-point row m-1 align-items-center no-gutters\">");
                    sb.AppendLine("<div class=\"col-1 font-weight-bold\">ID</div>");
                    sb.AppendLine("<div class=\"col-4 font-weight-bold\">Alias</div>");
                    sb.AppendLine("<div class=\"col-4 font-weight-bold\">Code</div>");
                    sb.AppendLine("<div class=\"col-3 px-2 font-weight-bold\"></div>");
                    sb.AppendLine("</div>");

                    foreach (var code in configuredCodes)
                    {
                        // Alias and code value are encoded once and reused both in the visible
                        // cells and in the action attributes.
                        var alias = WebUtility.HtmlEncode(code.Alias);
                        var codeValue = WebUtility.HtmlEncode(code.Code);
                        sb.AppendLine("<div class=\"row m-1 py-2 align-items-center rounded border no-gutters\">");
                        sb.AppendLine($"<div class=\"col-1\">{code.Id}</div>");
                        sb.AppendLine("<div class=\"col-4\">" + alias + "</div>");
                        sb.AppendLine("<div class=\"col-4\">" + codeValue + "</div>");
                        sb.AppendLine("<div class=\"col-3 px-2 d-flex justify-content-end\">");
                        // The delete anchor carries the hex home id and the node id of this lock,
                        // which is the same pair the handlers use to look the device up, along
                        // with the code ID.
                        sb.AppendLine($"<a class=\"px-2 mx-2 code-action\" data-code-action=\"delete\" data-code-id=\"{code.Id}\" " +
                                        "data-lock-location=\"" + location + "\" " +
                                        "data-lock-name=\"" + shortName + "\" " +
                                        "data-code-value=\"" + codeValue + "\" " +
                                        $"data-home-id=\"{lockDevice.ZWaveHomeIdAsHex}\" data-node-id=\"{lockDevice.NodeId}\" title=\"Delete lock code\"><i class=\"fas fa-trash-alt\"></i></a>");
                        // The edit anchor uses data-toggle and data-target to open the #edit_code
                        // modal, and passes the current code value and alias in its data
                        // attributes.
                        sb.AppendLine("<a class=\"mx-1 px-1 code-action\" data-code-action=\"edit\" data-toggle=\"modal\" data-target=\"#edit_code\" " +
                                      $"data-code-id=\"{code.Id}\" data-lock-location=\"{location}\" data-lock-name=\"{shortName}\" data-code-value=\"{codeValue}\" data-alias=\"{alias}\"" +
                                      $"data-home-id=\"{lockDevice.ZWaveHomeIdAsHex}\" data-node-id=\"{lockDevice.NodeId}\" title=\"Edit Lock Code\"><i class=\"fas fa-edit\"></i></a>");
                        sb.AppendLine("</div>");
                        sb.AppendLine("</div>");
                    }
                }
                else
                {
                    // Shown when the lock reports no Enabled or Disabled codes; the Reload and New
                    // buttons below are still rendered.
                    sb.AppendLine("<div class=\"row align-items-center p-2\">");
                    sb.AppendLine("<div class=\"col font-weight-lighter\">No codes configured for this device</div>");
                    sb.AppendLine("</div>");
                }

                sb.AppendLine("<div class=\"row m-1 no-gutters\">");
                sb.AppendLine("<div class=\"col d-flex justify-content-end\">");
                // The reload button carries only home id and node id, which is all ReloadCodes
                // reads.
                sb.AppendLine("<button type=\"button\" class=\"btn btn-secondary code-action\" data-code-action=\"reload\" " +
                              $"data-home-id=\"{lockDevice.ZWaveHomeIdAsHex}\" data-node-id=\"{lockDevice.NodeId}\">Reload Codes</button>");
                // The create button likewise carries only home id and node id; the free slot is
                // chosen later in the dialog.
                sb.AppendLine("<button type=\"button\" class=\"btn btn-primary code-action\" data-code-action=\"create\" " +
                              $"data-home-id=\"{lockDevice.ZWaveHomeIdAsHex}\" data-node-id=\"{lockDevice.NodeId}\">New Lock Code</button>");
                sb.AppendLine("</div>");
                sb.AppendLine("</div>");
              
                sb.AppendLine("</div>");
                sb.AppendLine("</div>");
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }

            // Returns the full panel, or a partial or empty string if an exception was logged.
            return sb.ToString();
        }

        /// <summary>
        /// Prepares the "Create Code" dialog page element.
        /// </summary>
        private JsonResponse ShowCreateCodeDialog(JsonRequest request)
        {
            // Every exit from this method returns this response; the action list decides whether
            // the dialog opens or a warning appears.
            var pageActionResponse = new PageActionResponse(request);
            var pageActionList = new List<FeaturePageAction>();

            try
            {
                // Convert request to manage locks request
                var manageLocksRequest = new ManageLocksJsonRequest(request);

                // Get device
                var nodeId = manageLocksRequest.GetNodeId();
                // The home id is kept as the raw string from the request and is passed as-is to
                // the network lookup and to the save button.
                var homeId = manageLocksRequest.HomeId;

                // The network is resolved by home id before the node id is checked, because node
                // ids are only looked up within a single network's DeviceMappings.
                var network = _controller.GetNetworkControllerByHomeId(homeId);
                // Checking the key before indexing turns an unknown node into the warning at the
                // else branch rather than a KeyNotFoundException.
                if (network.DeviceMappings.ContainsKey(nodeId))
                {
                    var lockDevice = network.DeviceMappings[nodeId];

                    // Get Codes
                    var userCodes = Task.Run(async () => { return await lockDevice.GetAllUserCodes(); }).GetAwaiter().GetResult();
                    // Only slots with status Available can receive a new code, so these are the
                    // only IDs offered in the selector.
                    var availableCodes = new List<LockUserCode>();
                    foreach (var code in userCodes.Values)
                    {
                        if (code.Status == LockUserCode.EUserCodeStatus.Available)
                        {
                            availableCodes.Add(code);
                        }
                    }

                    // Verify code availability before show new dialog
                    if (availableCodes.Count > 0)
                    {
                        // Format location and show
                        var location = (Controller.GetInstance().Location1DisplayFirst)
                            ? lockDevice.HsDeviceLocation + " | " + lockDevice.HsDeviceLocation2
                            : lockDevice.HsDeviceLocation2 + " | " + lockDevice.HsDeviceLocation;

                        // Update dialog parts
                        pageActionList.Add(new FeaturePageAction("set_html", "#new-code-lock-name", WebUtility.HtmlEncode(lockDevice.ShortName)));
                        // The location is encoded here rather than when it is built, because this
                        // text goes in as HTML.
                        pageActionList.Add(new FeaturePageAction("set_html", "#new-code-lock-location", WebUtility.HtmlEncode(location)));
                        // Clears the code input so that values from an earlier use of the dialog
                        // do not carry over.
                        pageActionList.Add(new FeaturePageAction("set_value", "#new-code-value", ""));
                        // Clears the alias input for the same reason.
                        pageActionList.Add(new FeaturePageAction("set_value", "#new-alias", ""));

                        // Update save button with details
                        pageActionList.Add(new FeaturePageAction("set_node_id_attr", "#new-code-save", lockDevice.NodeId.ToString()));
                        // Stores the home id on the save button as well; without both values
                        // ManageLocksJsonRequest throws in CreateCode.
                        pageActionList.Add(new FeaturePageAction("set_home_id_attr", "#new-code-save", homeId));

                        // Build slot selector
                        pageActionList.Add(new FeaturePageAction("set_html", "#new-code-id-div", BuildAvailableCodeIdSelect(availableCodes)));
                        // init_select must come after the set_html that inserts #new-code-id,
                        // since the select element does not exist until that action runs.
                        pageActionList.Add(new FeaturePageAction("init_select", "#new-code-id", null));

                        // Show dialog
                        pageActionList.Add(new FeaturePageAction("show_dialog", "#new_code", null));
                    }
                    else
                    {
                        // Reached when every slot is Enabled or Disabled; the dialog is not
                        // opened.
                        pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "No more available code, try to delete some, or reload codes from device."));
                    }
                }
                else
                {
                    // The node id is reported as the raw request string, not the parsed integer.
                    pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Could not find device definition for node " + manageLocksRequest.NodeId));
                }
            }
            catch(Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());

                // Covers missing keys, a node-id that cannot be parsed as an integer, and failures
                // inside GetAllUserCodes.
                pageActionList.Add(new FeaturePageAction("popwarningmessage", "", e.Message));
            }

            pageActionResponse.PageActions = pageActionList;
            return pageActionResponse;
        }

        /// <summary>
        /// Builds the slot selector; for available slots 3 and 7 it emits a disabled, preselected
        /// placeholder with an empty value, followed by options "User 3" and "User 7".
        /// </summary>
        private string BuildAvailableCodeIdSelect(List<LockUserCode> availableCodes)
        {
            var sb = new StringBuilder();

            sb.AppendLine("<select class='mdb-select md-form' id='new-code-id'>");
            sb.AppendLine("<option value='' disabled selected> Select an ID </option>");
            foreach (var code in availableCodes)
            {
                // Code IDs are integers, so they are written into the markup without encoding.
                sb.AppendLine($"<option value ='{code.Id}'> User {code.Id} </option>");
            }
            sb.AppendLine("</select>");

            return sb.ToString();
        }

        /// <summary>
        /// Reload Codes from device
        /// </summary>
        private JsonResponse ReloadCodes(JsonRequest request)
        {
            // Unlike the create and edit handlers, this one has no dialog button to restore.
            var pageActionResponse = new PageActionResponse(request);
            var pageActionList = new List<FeaturePageAction>();

            try
            {
                // Convert request to manage locks request
                var manageLocksRequest = new ManageLocksJsonRequest(request);

                // Get device
                var nodeId = manageLocksRequest.GetNodeId();
                var homeId = manageLocksRequest.HomeId;

                var network = _controller.GetNetworkControllerByHomeId(homeId);
                if (network.DeviceMappings.ContainsKey(nodeId))
                {
                    var lockDevice = network.DeviceMappings[nodeId];
                    // Blocks the request thread until the USER_CODE refresh finishes, passing a
                    // 60-second TimeSpan to RefreshCCValues.
                    var result = Task.Run(async () => { return  await lockDevice.RefreshCCValues(ECommandClass.USER_CODE, TimeSpan.FromSeconds(60)); }).GetAwaiter().GetResult();

                    // A false result only adds a warning; the panels are re-rendered at the next
                    // step in either case.
                    if (!result)
                    {
                        pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Failed to reload User Codes from lock. Check the logs for more information."));
                    }

                    // Re-renders every lock, not just this one, showing whatever codes the device
                    // mappings hold after the refresh.
                    pageActionList.Add(new FeaturePageAction("set_html", "#locks_div", BuildHtmlForLocks()));
                }
                else
                {
                    pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Could not find device definition for node " + manageLocksRequest.NodeId));
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());

                pageActionList.Add(new FeaturePageAction("popwarningmessage", "", e.Message));
            }

            pageActionResponse.PageActions = pageActionList;
            return pageActionResponse;
        }

        /// <summary>
        /// Create new code
        /// </summary>
        private JsonResponse CreateCode(JsonRequest request)
        {
            // Each exit path below re-enables #new-code-save and resets its label to "Save", so
            // the dialog's button is restored whatever the outcome.
            var pageActionResponse = new PageActionResponse(request);
            var pageActionList = new List<FeaturePageAction>();

            try
            {
                // Convert request to manage locks request
                var manageLocksRequest = new ManageLocksJsonRequest(request);

                // Get device
                var nodeId = manageLocksRequest.GetNodeId();
                var homeId = manageLocksRequest.HomeId;

                var network = _controller.GetNetworkControllerByHomeId(homeId);
                if (network.DeviceMappings.ContainsKey(nodeId))
                {
                    // If code-id is absent, CodeId returns "" and Convert.ToInt32("") throws
                    // FormatException, which the catch below turns into a warning; a missing
                    // code-value or alias is sent as an empty string.
                    var result = Task.Run(async () => { return await network.DeviceMappings[nodeId].SetUserCode(manageLocksRequest.GetCodeId(), manageLocksRequest.CodeValue, manageLocksRequest.Alias); }).GetAwaiter().GetResult();

                    // Restores the save button right after the call returns, before the result is
                    // checked.
                    pageActionList.Add(new FeaturePageAction("set_html", "#new-code-save", "Save"));
                    pageActionList.Add(new FeaturePageAction("remove_class", "#new-code-save", "disabled"));

                    if (result)
                    {
                        // Pauses the request thread for two seconds before re-rendering;
                        // UpdateCode has no such pause.
                        Thread.Sleep(2000);

                        pageActionList.Add(new FeaturePageAction("set_html", "#locks_div", BuildHtmlForLocks()));

                        // The dialog is hidden only on success, so after a failure the user's
                        // input stays in the dialog.
                        pageActionList.Add(new FeaturePageAction("hide_dialog", "#new_code", null));
                    }
                    else
                    {
                        pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Error while updating code. Check the logs for more information."));
                    }
                    
                }
                else
                {
                    // Restores the button here too, since this path never reaches the SetUserCode
                    // call.
                    pageActionList.Add(new FeaturePageAction("set_html", "#new-code-save", "Save"));
                    pageActionList.Add(new FeaturePageAction("remove_class", "#new-code-save", "disabled"));

                    pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Could not find device definition for node " + manageLocksRequest.NodeId));
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());

                // The catch path also restores the button, because the exception may come before
                // the restore at the top of the success branch.
                pageActionList.Add(new FeaturePageAction("set_html", "#new-code-save", "Save"));
                pageActionList.Add(new FeaturePageAction("remove_class", "#new-code-save", "disabled"));

                pageActionList.Add(new FeaturePageAction("popwarningmessage", "", e.Message));
            }

            pageActionResponse.PageActions = pageActionList;
            return pageActionResponse;
        }

        /// <summary>
        /// Update code
        /// </summary>
        private JsonResponse UpdateCode(JsonRequest request)
        {
            // Mirrors CreateCode but targets #edit-code-save and #edit_code, and re-renders
            // without a pause.
            var pageActionResponse = new PageActionResponse(request);
            var pageActionList = new List<FeaturePageAction>();

           
            try
            {
                // Convert request to manage locks request
                var manageLocksRequest = new ManageLocksJsonRequest(request);

                // Get device
                var nodeId = manageLocksRequest.GetNodeId();
                var homeId = manageLocksRequest.HomeId;

                var network = _controller.GetNetworkControllerByHomeId(homeId);
                if (network.DeviceMappings.ContainsKey(nodeId))
                {
                    // Uses the same SetUserCode call as CreateCode; the code ID comes from the
                    // edit anchor's data-code-id rather than from the slot selector.
                    var result = Task.Run(async () => { return await network.DeviceMappings[nodeId].SetUserCode(manageLocksRequest.GetCodeId(), manageLocksRequest.CodeValue, manageLocksRequest.Alias); }).GetAwaiter().GetResult();

                    // Restores the edit dialog's save button before the result is checked.
                    pageActionList.Add(new FeaturePageAction("set_html", "#edit-code-save", "Save"));
                    pageActionList.Add(new FeaturePageAction("remove_class", "#edit-code-save", "disabled"));

                    if (result)
                    {
                        pageActionList.Add(new FeaturePageAction("set_html", "#locks_div", BuildHtmlForLocks()));

                        // Closes the edit modal only when SetUserCode reports success.
                        pageActionList.Add(new FeaturePageAction("hide_dialog", "#edit_code", null));
                    }
                    else
                    {
                        pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Error while updating code. Check the logs for more information."));
                    }

                }
                else
                {
                    // Restores the button on the path where the node is unknown.
                    pageActionList.Add(new FeaturePageAction("set_html", "#edit-code-save", "Save"));
                    pageActionList.Add(new FeaturePageAction("remove_class", "#edit-code-save", "disabled"));

                    pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Could not find device definition for node " + manageLocksRequest.NodeId));
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());

                // Restores the button when an exception occurred at any point in the try block.
                pageActionList.Add(new FeaturePageAction("set_html", "#edit-code-save", "Save"));
                pageActionList.Add(new FeaturePageAction("remove_class", "#edit-code-save", "disabled"));

                pageActionList.Add(new FeaturePageAction("popwarningmessage", "", e.Message));
            }

            pageActionResponse.PageActions = pageActionList;
            return pageActionResponse;
        }

        /// <summary>
        /// Delete code
        /// </summary>
        private JsonResponse DeleteCode(JsonRequest request)
        {
            // Deletion is started from an anchor in the panel, not from a dialog, so no button
            // state is restored here.
            var pageActionResponse = new PageActionResponse(request);
            var pageActionList = new List<FeaturePageAction>();

            try
            {
                // Convert request to manage locks request
                var manageLocksRequest = new ManageLocksJsonRequest(request);

                // Get device
                var nodeId = manageLocksRequest.GetNodeId();
                var homeId = manageLocksRequest.HomeId;

                var network = _controller.GetNetworkControllerByHomeId(homeId);
                if (network.DeviceMappings.ContainsKey(nodeId))
                {
                    // ClearUserCode needs only the code ID; a missing code-id throws
                    // FormatException in GetCodeId and ends up in the catch.
                    var result = Task.Run(async () => { return await network.DeviceMappings[nodeId].ClearUserCode(manageLocksRequest.GetCodeId()); }).GetAwaiter().GetResult();

                    if (result)
                    {
                        // On success the whole lock list is re-rendered so that the cleared slot
                        // disappears from the table.
                        pageActionList.Add(new FeaturePageAction("set_html", "#locks_div", BuildHtmlForLocks()));
                    }
                    else
                    {
                        pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Error while deleting code. Check the logs for more information."));
                    }

                }
                else
                {
                    pageActionList.Add(new FeaturePageAction("popwarningmessage", "", "Could not find device definition for node " + manageLocksRequest.NodeId));
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());

                pageActionList.Add(new FeaturePageAction("popwarningmessage", "", e.Message));
            }

            pageActionResponse.PageActions = pageActionList;
            return pageActionResponse;
        }

        /// <summary>
        /// Returns a collection of device mappings for known lock devices.
        /// </summary>
        /// <returns>List of device mappings for known lock devices</returns>
        private List<DeviceMapping> GetLockDevices()
        {
            // Starts empty and is returned even if enumeration fails partway, so callers never
            // receive null.
            var lockDevices = new List<DeviceMapping>();

            try
            {
                // Only enabled network controllers are scanned; locks on other networks are not
                // listed.
                foreach (var network in _controller.EnabledNetworkControllers)
                {
                    var deviceMappings = network.DeviceMappingsList;
                    // Networks whose mapping list is null are skipped.
                    if (deviceMappings != null)
                    {
                        foreach (var dm in deviceMappings)
                        {
                            // A device qualifies only if it has a HomeSeer reference above 0,
                            // supports the USER_CODE command class and reports at least one user
                            // code slot.
                            if (dm.HsDeviceRef > 0 && dm.SupportsCC(ECommandClass.USER_CODE) && dm.GetUserCodeNumber() > 0)
                                lockDevices.Add(dm);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // After logging, the devices collected before the exception are still returned.
                Logger.LogError(e.Message);
                Logger.LogTrace(e.ToString());
            }

            return lockDevices;
        }
        #endregion
    }
}
