/*
 * Drives a stepped web page that uploads a firmware file and flashes it onto one Z-Wave device.
 * The constructor maps each page request to a handler: load-page fills the device list,
 * check-firmware-file confirms the upload, start-firmware-update launches the update in the
 * background, and get-firmware-update-status is polled to render progress until the update ends.
 * The raw upload post is handled in PostBackProc, which stores the file path in _firmwareFile.
 * Progress callbacks and the completion continuation run outside the request handlers and write
 * _logs, _firmwareUpdateRunning and _firmwareUpdateMsgResult, which the status handler reads;
 * abort-firmware-update sets _firmwareUpdateAborted.
 */
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using ZWaveJS.NET;
using ZWaveJS.NET.Enums;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class UpdateDeviceFirmwarePage : AbstractFeaturePage
    {
        /// <summary>
        /// Shared controller instance, used to list device mappings and to find the network
        /// controller that owns a node.
        /// </summary>
        static Controller _controller = Controller.GetInstance();
        /// <summary>
        /// Request names the page sends; each one is bound to one handler in the constructor.
        /// </summary>
        private const string LoadPageKey = "load-page";
        private const string CheckFirmwareFileKey = "check-firmware-file";
        private const string StartFirmwareUpdateKey = "start-firmware-update";
        private const string GetFirmwareUpdateStatusKey = "get-firmware-update-status";
        private const string AbortFirmwareUpdateKey = "abort-firmware-update";

        public override string Title { get; set; } = "Update Firmware";
        public override string FileName { get; set; } = "update-device-firmware.html";

        /// <summary>
        /// Progress lines shown on the log step. They are written from the progress callback and
        /// from Abort, so additions and clearing go through lock(_logs), and the rendered list
        /// comes from SnapshotLogs.
        /// </summary>
        private List<LogLine> _logs = new List<LogLine>();
        /// <summary>
        /// Full path of the last upload after it was renamed to its uploaded name; empty when no
        /// upload has produced a file.
        /// </summary>
        string _firmwareFile;
        /// <summary>
        /// True from StartFirmwareUpdate until the continuation's finally block runs; GetStatus
        /// keeps polling while it is true.
        /// </summary>
        bool _firmwareUpdateRunning;
        /// <summary>
        /// Set only when the device confirms an abort. It chooses the fallback summary text when no
        /// result message exists.
        /// </summary>
        bool _firmwareUpdateAborted;
        /// <summary>
        /// Summary built by the completion continuation; empty means no result message has been
        /// produced yet.
        /// </summary>
        string _firmwareUpdateMsgResult = "";

        /// <summary>
        /// One rendered line of the status log; lines with IsError get the text-danger style in
        /// GetStatus.
        /// </summary>
        private class LogLine
        {
            public string Message { get; private set; }
            public bool IsError { get; private set; }

            public LogLine(string message, bool isError = false)
            {
                Message = message;
                IsError = isError;
            }
        }

        /// <summary>
        /// _firmwareFile starts empty, so CheckFirmwareFile reports that no file was uploaded until
        /// PostBackProc succeeds.
        /// </summary>
        public UpdateDeviceFirmwarePage ()
        {
            _firmwareFile = "";
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(CheckFirmwareFileKey, CheckFirmwareFile);
            RegisterRequestCallback(StartFirmwareUpdateKey, StartFirmwareUpdate);
            RegisterRequestCallback(GetFirmwareUpdateStatusKey, GetStatus);
            RegisterRequestCallback(AbortFirmwareUpdateKey, Abort);
        }

        /// <summary>
        /// Raw posts that carry the qqfile field are file uploads and are handled here; every other
        /// post is passed to the base implementation.
        /// </summary>
        public override string PostBackProc(string data, string user, int userRights)
        {
            // Handles the firmware file upload (upload action name is qqfile).
            if ( data.Contains("qqfile"))
            {
                try
                {
                    // The post body is parsed as a query string: qqfile holds the client's file
                    // name and FirmwareFileUpload_Temp_File holds the server's temporary name.
                    var qs = HttpUtility.ParseQueryString(data);
                    var fileName = qs["qqfile"];
                    // The server stores uploads in the temp folder of its root, the plugin's working folder.
                    var tempFile = Path.Combine(Path.GetFullPath("temp"), Path.GetFileName(qs["FirmwareFileUpload_Temp_File"]));
                    // Cleared before the rename so that a nameless upload, or a failure after this
                    // point, leaves no stale path for CheckFirmwareFile to accept.
                    _firmwareFile = "";
                    if ( !String.IsNullOrEmpty(fileName) )
                    {
                        // GetFileName strips any directory part of the client name, so
                        // "sub/fw.bin" becomes "fw.bin". Empty, "." and ".." results are refused
                        // so that the target is a file name inside the temp folder.
                        var uploadedName = Path.GetFileName(fileName);
                        if ( String.IsNullOrEmpty(uploadedName) || uploadedName == "." || uploadedName == ".." )
                        {
                            throw new ArgumentException("Invalid firmware file name: " + fileName);
                        }
                        // The temp file is renamed to the uploaded name in the same folder. Any
                        // existing file with that name is deleted first, because File.Move throws
                        // when the destination exists.
                        var newFilePath = System.IO.Path.Combine(Path.GetDirectoryName(tempFile), uploadedName);
                        if ( File.Exists(newFilePath) )
                        {
                            File.Delete(newFilePath);
                        }
                        File.Move(tempFile, newFilePath);
                        _firmwareFile = newFilePath;
                    }
                }
                catch (Exception ex)
                {
                    // Upload errors are only logged; the uploader gets an empty reply whether or
                    // not the file was stored.
                    Logger.LogError(ex.Message);
                    Logger.LogTrace(ex.ToString());
                }
                return "";
            }

            return base.PostBackProc(data, user, userRights);
        }

        /// <summary>
        /// Fills the first step. With no device mappings it hides the stepper and shows an alert;
        /// otherwise it builds the device select, preselecting the home and node IDs from the
        /// request, and init_select asks the page to initialise it.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            PageActionResponse result = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                // Throws KeyNotFoundException when home-id or node-id is absent; the catch turns
                // that into a warning popup.
                UpdateDeviceFirmwareRequest req = new UpdateDeviceFirmwareRequest(request);

                if ( _controller.GetAllDeviceMappingsSortedByFullName().Count() == 0 )
                {
                    pageActions.Add(new FeaturePageAction("hide", "#stepper-content"));
                    pageActions.Add(new FeaturePageAction("set_text", "#alert-message", "No Z-Wave devices found."));
                    pageActions.Add(new FeaturePageAction("show", "#alert-message"));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("set_html", "#device-list", BuildHtmlDeviceList(req.HomeId, req.NodeId)));
                    pageActions.Add(new FeaturePageAction("init_select", "#device-id-sl"));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            result.PageActions = pageActions;

            return result;
        }

        /// <summary>
        /// Each option value is the hex home ID, a dash and the node ID, so node 5 ends in "-5".
        /// The option whose pair equals homeId and nodeId is marked selected, and the disabled
        /// placeholder is selected only when nodeId is null or empty.
        /// </summary>
        private string BuildHtmlDeviceList(string homeId, string nodeId)
        {
            var sb = new StringBuilder();

            sb.AppendLine("<select class='mdb-select md-form' id='device-id-sl' searchable='Search for a device here...' required>");
            sb.AppendLine("<option value='-1' disabled " + (string.IsNullOrEmpty(nodeId) ? "selected" : "") + ">Select Device</option>");
            foreach( var d in _controller.GetAllDeviceMappingsSortedByFullName() )
            {
                sb.AppendLine(String.Format("<option value='{0}-{1}' {2}>{3}</option>",
                    d.ZWaveHomeIdAsHex, d.NodeId,
                    (d.ZWaveHomeIdAsHex == homeId && d.NodeId.ToString() == nodeId) ? "selected" : "",
                    d.FullName));
            }
            sb.AppendLine("</select>");

            return sb.ToString();
        }

        /// <summary>
        /// Advances the stepper only when the client reports a file name, an upload path is stored,
        /// that path ends with the name and the file is still on disk. For example, a stored
        /// ".../temp/fw.bin" with name "fw.bin" passes, while name "other.bin" gives the retry
        /// warning.
        /// </summary>
        private JsonResponse CheckFirmwareFile(JsonRequest request)
        {
            PageActionResponse result = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                UpdateDeviceFirmwareRequest req = new UpdateDeviceFirmwareRequest(request);

                if ( !string.IsNullOrWhiteSpace(req.FirmwareFileName) && !string.IsNullOrWhiteSpace(_firmwareFile) )
                {
                    if ( _firmwareFile.EndsWith(req.FirmwareFileName) && File.Exists(_firmwareFile) )
                    {
                        pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("popwarningmessage", "", "Something went wrong while uploading the file. Please try again"));
                    }
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", "No firmware file uploaded. Please try again"));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            result.PageActions = pageActions;

            return result;
        }

        /// <summary>
        /// Resets the log and the state flags, then starts the device's firmware update without
        /// waiting for it. The method returns at once with actions that show the log step and
        /// schedule the first status poll; the continuation later fills _firmwareUpdateMsgResult
        /// and clears _firmwareUpdateRunning.
        /// </summary>
        private JsonResponse StartFirmwareUpdate(JsonRequest request)
        {
            var pageActions = new List<FeaturePageAction>();
            PageActionResponse result = new PageActionResponse(request);

            try
            {
                UpdateDeviceFirmwareRequest req = new UpdateDeviceFirmwareRequest(request);
                // The flags are reset before the device lookup, so a previous run's result or
                // abort state cannot appear in this run's summary.
                lock (_logs) { _logs.Clear(); }
                _firmwareUpdateRunning = true;
                _firmwareUpdateAborted = false;
                _firmwareUpdateMsgResult = "";

                // GetNodeId throws FormatException on a non-numeric node-id, and the catch below
                // shows it as a warning.
                int nodeId = req.GetNodeId();
                string homeId = req.HomeId;
                NetworkController network = _controller.GetNetworkControllerByHomeId(homeId);
                // The null-conditional compared with true treats an unknown home ID (a null
                // network) the same as an unknown node.
                if ( network?.DeviceMappings.ContainsKey(nodeId) == true )
                {
                    // ContinueWith runs once the update task ends, whatever the outcome. Reading
                    // R.Result on a faulted task throws, which lands in the catch and produces the
                    // "Unexpected error" summary.
                    network.DeviceMappings[nodeId].UpdateFirmware(_firmwareFile, OnFirmwareUpdateProgress).ContinueWith(R => {
                        try
                        {
                            // When the payload is not a NodeFirmwareUpdateResultArgs, the as-cast
                            // gives null and the generic Success/FormatErrorMsg branch below
                            // builds the message.
                            var firmwareResult = R.Result.ResultPayload as NodeFirmwareUpdateResultArgs;
                            if ( firmwareResult != null )
                            {
                                if ( firmwareResult.success )
                                {
                                    _firmwareUpdateMsgResult = "Firmware Update COMPLETED. ";
                                    // On success the status adds detail. For example,
                                    // ErrorWillReboot with waitTime 30 and reInterview true yields
                                    // "Firmware Update COMPLETED. The device will now restart.
                                    // This will take approximately 30 seconds Afterwards the
                                    // device will be re-interviewed. Wait until the interview is
                                    // done before interacting with the device again."
                                    if ( firmwareResult.status == NodeFirmwareUpdateStatus.ErrorFirmwareFileActivationFailed )
                                    {
                                        _firmwareUpdateMsgResult += "The firmware must be activated manually, likely by pushing a button on the device.";
                                    }
                                    else if ( firmwareResult.status == NodeFirmwareUpdateStatus.ErrorWillReboot )
                                    {
                                        _firmwareUpdateMsgResult += "The device will now restart.";
                                        if ( (firmwareResult.waitTime ?? 0) > 0)
                                        {
                                            _firmwareUpdateMsgResult += String.Format(" This will take approximately {0} seconds", firmwareResult.waitTime);
                                        }
                                    }
                                    else if ( !firmwareResult.reInterview )
                                    {
                                        // The wait notice is added here only when there is no
                                        // re-interview, because the re-interview block below words
                                        // the wait itself.
                                        if ( (firmwareResult.waitTime ?? 0) > 0)
                                        {
                                            _firmwareUpdateMsgResult += String.Format("Please wait {0} seconds before interacting with the device again.", firmwareResult.waitTime);
                                        }
                                    }
                                    // A null waitTime counts as 0 in these checks, so with no wait
                                    // the text says the re-interview starts now.
                                    if ( firmwareResult.reInterview)
                                    {
                                        if ( (firmwareResult.waitTime ?? 0) > 0)
                                        {
                                            _firmwareUpdateMsgResult += " Afterwards the device will be re-interviewed.";
                                        }
                                        else
                                        {
                                            _firmwareUpdateMsgResult += " The device will now be re-interviewed.";
                                        }
                                        _firmwareUpdateMsgResult += " Wait until the interview is done before interacting with the device again.";
                                    }
                                }
                                else
                                {
                                    _firmwareUpdateMsgResult = "Firmware Update FAILED. ";
                                    // Statuses that are not listed leave only the "Firmware Update
                                    // FAILED. " prefix as the message.
                                    switch( firmwareResult.status )
                                    {
                                        case NodeFirmwareUpdateStatus.ErrorTimeout:
                                        {
                                            _firmwareUpdateMsgResult += "There was a timeout during the firmware update.";
                                            break;
                                        }
                                        case NodeFirmwareUpdateStatus.ErrorChecksum:
                                        {
                                            _firmwareUpdateMsgResult += "Invalid checksum.";
                                            break;
                                        }
                                        case NodeFirmwareUpdateStatus.ErrorTransmissionFailed:
                                        {
                                            _firmwareUpdateMsgResult += "The transmission failed or was aborted.";
                                            break;
                                        }
                                        case NodeFirmwareUpdateStatus.ErrorInvalidManufacturerId:
                                        {
                                            _firmwareUpdateMsgResult += "The manufacturer ID is invalid.";
                                            break;
                                        }
                                        case NodeFirmwareUpdateStatus.ErrorInvalidFirmwareId:
                                        {
                                            _firmwareUpdateMsgResult += "The firmware ID is invalid.";
                                            break;
                                        }
                                        case NodeFirmwareUpdateStatus.ErrorInvalidFirmwareTarget:
                                        {
                                            _firmwareUpdateMsgResult += "The firmware target is invalid.";
                                            break;
                                        }
                                        case NodeFirmwareUpdateStatus.ErrorNotNeeded:
                                        case NodeFirmwareUpdateStatus.ErrorInvalidFirmwareFile:
                                        {
                                            _firmwareUpdateMsgResult += "The firmware header is invalid.";
                                            break;
                                        }
                                        case NodeFirmwareUpdateStatus.ErrorInsufficientMemory:
                                        {
                                            _firmwareUpdateMsgResult += "The device does not have enough memory to perform the firmware update.";
                                            break;
                                        }
                                        case NodeFirmwareUpdateStatus.ErrorInvalidHardwareVersion:
                                        {
                                            _firmwareUpdateMsgResult += "The hardware version is invalid.";
                                            break;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                if ( R.Result.Success )
                                {
                                    _firmwareUpdateMsgResult = "Firmware Update COMPLETED.";
                                }
                                else
                                {
                                    _firmwareUpdateMsgResult = "Firmware Update FAILED. " + R.Result.FormatErrorMsg();
                                }
                            }
                        } catch ( Exception ex ) {
                            _firmwareUpdateMsgResult = "Unexpected error while updating firmware: " + ex.Message;
                        } finally {
                            // Cleared in finally so that GetStatus stops polling even when
                            // building the message threw.
                            _firmwareUpdateRunning = false;
                        }
                    });

                    pageActions.Add(new FeaturePageAction("show", "#step4-log"));

                    // Asks the page to send a get-firmware-update-status request with a delay
                    // value of 2000, which starts the poll loop handled by GetStatus.
                    JsonRequest statusRequest = new JsonRequest(){
                        Request = GetFirmwareUpdateStatusKey
                    };
                    pageActions.Add(new FeaturePageAction("callback", "2000", statusRequest.ToJson()));
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", "Could not find device definition for node "+req.NodeId));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            result.PageActions = pageActions;

            return result;
        }

        /// <summary>
        /// Called with each progress report during the update. Identical consecutive lines are
        /// skipped, so progress 42 reported twice adds only one "42% done" line. Errors are logged
        /// and not passed back to the caller.
        /// </summary>
        private void OnFirmwareUpdateProgress(ZWaveNode node, NodeFirmwareUpdateProgressArgs args)
        {
            try
            {
                string logText = String.Format("Firmware Update in progress: {0}% done", args.progress);
                lock (_logs)
                {
                    if ( _logs.LastOrDefault()?.Message != logText )
                    {
                        _logs.Add(new LogLine(logText));
                    }
                }
            } catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Copies the list under the lock so GetStatus can iterate over it while progress callbacks
        /// keep adding lines.
        /// </summary>
        private List<LogLine> SnapshotLogs()
        {
            lock (_logs)
            {
                return _logs.ToList();
            }
        }

        /// <summary>
        /// Poll handler: it renders every log line into the log table and scrolls to the bottom.
        /// While the update runs it schedules another poll; once the update has stopped it writes
        /// the summary and moves the stepper on. The summary is the continuation's message when one
        /// exists, otherwise "ABORTED" after a confirmed abort or "COMPLETED".
        /// </summary>
        private JsonResponse GetStatus(JsonRequest request)
        {
            PageActionResponse result = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                if ( _logs.Count > 0 )
                {
                    StringBuilder sb = new StringBuilder();
                    foreach( var log in SnapshotLogs() )
                    {
                        if ( log.IsError )
                        {
                            sb.AppendLine("<tr><td class=\"text-danger\">" + log.Message + "</td></tr>");
                        }
                        else
                        {
                            sb.AppendLine("<tr><td>" + log.Message + "</td></tr>");
                        }
                    }

                    pageActions.Add(new FeaturePageAction("set_html", "tbody.function-log", sb.ToString()));
                    pageActions.Add(new FeaturePageAction("scroll_bot", "#step4-log-table-body"));
                }

                if ( !_firmwareUpdateRunning )
                {
                    String summary = "";
                    if ( _firmwareUpdateAborted )
                    {
                        summary = string.IsNullOrEmpty(_firmwareUpdateMsgResult) ? "Firmware Update ABORTED." : _firmwareUpdateMsgResult;
                    }
                    else
                    {
                        summary = string.IsNullOrEmpty(_firmwareUpdateMsgResult) ? "Firmware Update COMPLETED." : _firmwareUpdateMsgResult;
                    }

                    pageActions.Add(new FeaturePageAction("set_text", "#step5-summary-txt", summary));
                    pageActions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                }
                else
                {
                    // Reschedules the same status request with a delay value of 2000, so polling
                    // continues until _firmwareUpdateRunning becomes false.
                    CallbackPageAction action = new CallbackPageAction(new JsonRequest(){
                        Request = GetFirmwareUpdateStatusKey
                    }.ToJson(), 2000);
                    pageActions.Add(action);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            result.PageActions = pageActions;

            return result;
        }

        /// <summary>
        /// Requests an abort for the node named in the request and blocks this handler until the
        /// device answers. Only a true result sets _firmwareUpdateAborted; otherwise a warning
        /// names the device.
        /// </summary>
        private JsonResponse Abort(JsonRequest request)
        {
            PageActionResponse result = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                UpdateDeviceFirmwareRequest req = new UpdateDeviceFirmwareRequest(request);

                int nodeId = req.GetNodeId();
                string homeId = req.HomeId;
                NetworkController network = _controller.GetNetworkControllerByHomeId(homeId);
                if ( network?.DeviceMappings.ContainsKey(nodeId) == true )
                {
                    // Logged before the call, so the next status poll shows the abort attempt even
                    // while this handler is still waiting.
                    lock (_logs) { _logs.Add(new LogLine("Aborting...")); }
                    DeviceMapping device = network.DeviceMappings[nodeId];
                    // Task.Run with GetResult waits synchronously for the async abort, because
                    // this callback returns a JsonResponse rather than a Task.
                    var AbortResult = Task.Run<bool>(async () => await device.AbortFirmwareUpdate()).GetAwaiter().GetResult();
                    if ( AbortResult )
                    {
                        _firmwareUpdateAborted = true;
                    }
                    else
                    {
                        pageActions.Add(new FeaturePageAction("popwarningmessage", "", "Failed to abort firmware update for " + device.FullName));
                    }
                }
                else
                {
                    pageActions.Add(new FeaturePageAction("popwarningmessage", "", "Could not find device definition for node "+req.NodeId));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            result.PageActions = pageActions;

            return result;
        }
    }
}
