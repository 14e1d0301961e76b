/*
 * Runs a multi-step web page for Z-Wave controller maintenance: pinging nodes, rebuilding routes,
 * restarting or resetting the interface, and backing up or restoring the controller's NVM as
 * files. The constructor binds the request keys the page sends to handler methods, and each
 * handler answers with a list of page actions such as show, set_html, next_step or callback. Long
 * work runs in the background and writes into the shared _logs list and into the running, aborted
 * and result fields. The page then polls GetStatus, which renders the log and, once the running
 * flag clears, shows the summary and advances the stepper. The chosen network is kept in _network
 * by the file-list and start handlers; StartBackup and StartRestore use it without looking it up
 * again, so GetBackupFileName or GetRestoreFileList must run before them.
 */
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.ZWave;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using ZWaveJS.NET;
using Constants = HomeSeer.PluginSdk.Constants;
using System.IO;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// Handler state lives in instance fields, so one run at a time per page instance is assumed: a
    /// new start clears the log and flags of the previous run.
    /// </summary>
    public class AdvancedControllerFunctionsPage : AbstractFeaturePage
    {
        #region Public Properties

        public override string Title { get; set; } = "Advanced Functions";
        public override string FileName { get; set; } = "adv-controller-functions.html";

        #endregion Public Properties

        #region Public Constructor

        public AdvancedControllerFunctionsPage()
        {
            // Each key must match the request name the page script sends; the get-func-status key
            // is also built into the delayed callbacks so the page keeps polling GetStatus.
            RegisterRequestCallback(LoadPageKey, LoadPage);
            RegisterRequestCallback(StartFuncKey, StartSelectedFunction);
            RegisterRequestCallback(GetFuncStatusKey, GetStatus);
            RegisterRequestCallback(AbortFuncKey, Abort);
            RegisterRequestCallback(GetDefaultBackupFileNameKey, GetBackupFileName);
            RegisterRequestCallback(GetRestoreFileListKey, GetRestoreFileList);
            RegisterRequestCallback(StartBackupKey, StartBackup);
            RegisterRequestCallback(StartRestoreKey, StartRestore);
        }

        #endregion Public Constructor

        #region Private Fields

        /// <summary>
        /// Static, so every instance of this page shares the same controller and its list of
        /// enabled networks, which the handlers search by network id.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();

        // logging
        private List<LogLine> _logs = new List<LogLine>();

        // state variables
        private bool _controllerFunctionRunning = false;
        /// <summary>
        /// Set by Abort; PingAllNodes checks it between nodes, and GetStatus uses it only to pick
        /// the ABORTED rather than the COMPLETED default summary.
        /// </summary>
        private bool _controllerFunctionAborted = false;

        // variables to keep the state of the processes
        private string _controllerFunction = "";
        /// <summary>
        /// When non-empty it replaces GetStatus's default summary; background continuations and
        /// event handlers set it before clearing the running flag, so the poll that sees the flag
        /// cleared also sees the message.
        /// </summary>
        private string _controllerFunctionMsgResult = "";
        /// <summary>
        /// Holds the network found by the latest lookup; StartBackup, StartRestore, Abort and the
        /// rebuild-routes handlers read it without a lookup of their own.
        /// </summary>
        private NetworkController _network = null;

        #endregion Private Fields

        #region Private Constants

        // identifiers for the callbacks
        private const string
            LoadPageKey = "load-page",
            StartFuncKey = "start-func",
            GetFuncStatusKey = "get-func-status",
            AbortFuncKey = "abort-func",

            // backup restore
            GetDefaultBackupFileNameKey = "get-backup-file-name",
            GetRestoreFileListKey = "get-restore-files",
            StartBackupKey = "start-backup",
            StartRestoreKey = "start-restore";

        #endregion Private Constants

        #region Private Methods

        /// <summary>
        /// Builds the network &lt;select&gt;. With exactly one network that option is preselected
        /// and the placeholder is not; with two or more the disabled placeholder (value -1) is
        /// selected, so the user must pick one. Example: nNets = 1 gives a plain placeholder and
        /// one option marked selected.
        /// </summary>
        private string BuildHtmlNetworkList()
        {
            StringBuilder content = new StringBuilder();

            int nNets = _controller.EnabledNetworkControllers.Count();

            // first the select
            content.AppendLine("<select class='mdb-select md-form' id='network-sl' required>");
            content.AppendLine("<option value='-1' disabled " + (nNets > 1 ? "selected" : "") + ">Select a Network</option>");

            // then the options
            foreach (var network in _controller.EnabledNetworkControllers)
            {
                // The option value is the network id, which later requests send back as NetworkId
                // for GetNetworkControllerByNetworkId.
                content.AppendLine($"<option value='{network.Id}' " + (nNets == 1 ? "selected" : "") + $">{network.FriendlyName}</option>");
            }

            content.AppendLine("</select>");

            return content.ToString();
        }

        /// <summary>
        /// With no enabled network the stepper is hidden and an alert linking to the add-network
        /// page is shown; otherwise the select is injected, then initialised, then the stepper is
        /// revealed.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);
            List<FeaturePageAction> actions = new List<FeaturePageAction>();

            try
            {
                if (_controller.EnabledNetworkControllers.Count() == 0)
                {
                    actions.Add(new FeaturePageAction("hide", "#stepper-content"));
                    actions.Add(new FeaturePageAction("set_html", "#alert-message", "No Z-Wave network has been configured. Got to the <a href='/ZWavePlus/add-network.html'>Add Network page</a> to add one"));
                    actions.Add(new FeaturePageAction("show", "#alert-message"));
                }
                else
                {
                    actions.Add(new FeaturePageAction("set_html", "#network-list", BuildHtmlNetworkList()));
                    // Must follow the set_html above, because #network-sl exists only once that
                    // HTML is on the page.
                    actions.Add(new FeaturePageAction("init_select", "#network-sl"));
                    actions.Add(new FeaturePageAction("show", "#stepper-content"));
                    actions.Add(new FeaturePageAction("set_text", "#step1-intro-text", $"Choose a network and a function then Tap CONTINUE to start the process."));
                }
            }
            catch (Exception ex)
            {
                // Only the message goes to the error log and the full exception text to trace; the
                // user gets a warning popup.
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Looks up the selected network and stores it in _network for StartBackup, then proposes a
        /// default file name and moves the stepper on to the backup step.
        /// </summary>
        private JsonResponse GetBackupFileName(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);
            List<FeaturePageAction> actions = new List<FeaturePageAction>();
            try
            {
                var startRequest = new StartControllerFunctionJsonRequest(request);

                // let's get the network controller
                _network = _controller.GetNetworkControllerByNetworkId(startRequest.NetworkId);

                // The null-conditional chain sends a missing network, client or controller to the
                // same not-connected branch, which returns the stepper to step 1.
                if (_network?.ZWaveJsClient?.Controller != null)
                {

                    // Home id in hex plus the local time; the time format uses dots instead of
                    // colons, so the name stays valid as a file name and sorts by time.
                    string fileName = _network.ZWaveHomeIdAsHex + "_" + DateTime.Now.ToString("yyyy-MM-dd_HH.mm.ss") + ".bin";

                    actions.Add(new FeaturePageAction("set_value", "#backup-input", fileName));
                    actions.Add(new FeaturePageAction("show", "#step2-backup"));
                    actions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                }
                else
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", "Can't run advanced controller functions because the plugin is not connected to the Z-Wave JS Server."));
                    actions.Add(new FeaturePageAction("set_step", "#process-stepper", "1"));
                }

            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                actions.Add(new FeaturePageAction("set_step", "#process-stepper", "1"));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Looks up the network and stores it in _network for StartRestore, then offers the files
        /// in that network's NVM backup folder. Every file name is listed whatever its extension,
        /// and only the bare name is sent; StartRestore rebuilds the full path from it.
        /// </summary>
        private JsonResponse GetRestoreFileList(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);
            List<FeaturePageAction> actions = new List<FeaturePageAction>();
            try
            {
                var startRequest = new StartControllerFunctionJsonRequest(request);

                // let's get the network controller
                _network = _controller.GetNetworkControllerByNetworkId(startRequest.NetworkId);

                if (_network?.ZWaveJsClient?.Controller != null)
                {
                    // let's see if there are any .bin files in the backup folder
                    string backupDir = _network.GetNvmBackupDir();

                    // A folder that was never created (no backup has been written yet) gets its
                    // own message naming the path, and the stepper goes back to step 1.
                    if (!Directory.Exists(backupDir))
                    {
                        // show the failure to the user
                        actions.Add(new FeaturePageAction("popwarningmessage", "", "Could not find any file that can be used to restore (" + backupDir + " does not exist)"));
                        actions.Add(new FeaturePageAction("set_step", "#process-stepper", "1"));
                    }
                    else
                    {
                        // get all files
                        var fileList = Directory.GetFiles(backupDir);
                        // Directory.GetFiles returns an empty array for an empty folder, so that
                        // case falls to the no-files branch below.
                        if (fileList != null && fileList.Length > 0)
                        {
                            StringBuilder optionsList = new StringBuilder();
                            // The disabled, preselected placeholder forces the user to pick an
                            // actual file before a restore can be requested.
                            optionsList.AppendLine("<option value=\"-1\" disabled selected>Choose a backup file</option>");

                            // fill the select
                            foreach (var elem in fileList)
                            {
                                var fileName = Path.GetFileName(elem);
                                optionsList.AppendLine("<option value=\"" + fileName + "\">" + fileName + "</option>");
                            }

                            actions.Add(new FeaturePageAction("set_html", "#restore-file-sl", optionsList.ToString()));
                            actions.Add(new FeaturePageAction("init_select", "#restore-file-sl"));
                            actions.Add(new FeaturePageAction("show", "#step2-restore"));
                            actions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                        }
                        // show a pop up with the error that there are no files
                        else
                        {
                            // show the failure to the user
                            actions.Add(new FeaturePageAction("popwarningmessage", "", "Could not find any file that can be used to restore."));
                            actions.Add(new FeaturePageAction("set_step", "#process-stepper", "1"));
                        }
                    }
                }
                else
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", "Can't run advanced controller functions because the plugin is not connected to the Z-Wave JS Server."));
                    actions.Add(new FeaturePageAction("set_step", "#process-stepper", "1"));
                }

            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                actions.Add(new FeaturePageAction("set_step", "#process-stepper", "1"));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Clears the log and state, looks up the network, then dispatches on the function name.
        /// Only ping and a successfully started rebuild-routes switch the page to polling; restart,
        /// reset, unknown names and a failed rebuild start put msg straight into the summary and
        /// advance the stepper.
        /// </summary>
        private JsonResponse StartSelectedFunction(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);
            List<FeaturePageAction> actions = new List<FeaturePageAction>();
            try
            {
                var startRequest = new StartControllerFunctionJsonRequest(request);

                // this is what we'll send back if something fails
                var msg = "";
                var startedSuccessfully = false;

                // Locked because background work from the previous run (ping loop, event handlers,
                // progress callbacks) may still be appending to the list.
                lock (_logs) _logs.Clear();

                // Reset here and set true by the function itself, so a failed start leaves it
                // false; the old result and abort flag are cleared so they cannot leak into this
                // run's summary.
                _controllerFunctionRunning = false;
                _controllerFunctionAborted = false;
                _controllerFunction = startRequest.ControllerFunction;
                _controllerFunctionMsgResult = "";

                // let's get the network controller
                _network = _controller.GetNetworkControllerByNetworkId(startRequest.NetworkId);

                if (_network?.ZWaveJsClient?.Controller != null)
                {
                    switch (startRequest.ControllerFunction)
                    {
                        case "ping":
                            startedSuccessfully = true;
                            // The returned Task is not awaited: PingAllNodes runs synchronously up
                            // to its first awaited ping, which sets the running flag before this
                            // handler returns, and the rest continues in the background.
                            PingAllNodes();
                            break;

                        case "rebuild-routes":
                            // Blocks until the server answers the start request; completion
                            // arrives later through RebuildRoutesDoneEventHandler.
                            bool success = BeginRebuildingRoutes();
                            if (success)
                            {
                                startedSuccessfully = true;
                            }
                            else
                            {
                                msg = "Failed to start Rebuild Routes controller function";
                            }
                            break;

                        // Both reset branches wait for the command to finish and leave
                        // startedSuccessfully false, so even a success message goes straight to
                        // the summary step without polling.
                        case "restart-interface":
                            msg = RestartInterface();
                            // An exception inside RestartInterface or ResetInterface returns a
                            // failure message for the summary.
                            break;

                        case "reset-interface":
                            msg = ResetInterface();
                            break;

                        default: // didn't find a function with the desired name
                            // An unrecognised name is not an exception; it is shown as the summary
                            // text like any other failure.
                            msg = $"Unknown controller function {startRequest.ControllerFunction}. Please try again.";
                            break;
                    }

                    // enable the log window and abort button
                    if (startedSuccessfully)
                    {
                        actions.Add(new FeaturePageAction("show", "#step3-log"));
                        actions.Add(new FeaturePageAction("show", "#f-step-log-detail-btn"));

                        // a bit of time to update the logs before starting all over
                        var src = new JsonRequest { Request = GetFuncStatusKey };
                        // Asks the page to send a get-func-status request after a delay of 1000,
                        // which starts the GetStatus polling loop.
                        actions.Add(new FeaturePageAction("callback", "1000", src.ToJson()));
                    }
                    else
                    {
                        actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", msg));
                        // Skips the log step and moves to the summary step, showing msg.
                        actions.Add(new FeaturePageAction("next_step", "#process-stepper"));
                    }

                }
                else
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", "Can't run advanced controller functions because the plugin is not connected to the Z-Wave JS Server."));
                    // Returns to step 1 so the user can choose another network.
                    actions.Add(new FeaturePageAction("set_step", "#process-stepper", "1"));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", $"Controller function FAILED. Please try again. - {ex.Message}"));
                // An exception jumps directly to step 4, the summary step, with the error text.
                actions.Add(new FeaturePageAction("set_step", "#process-stepper", "4"));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Starts a raw NVM read and returns at once; the continuation writes the bytes to the
        /// chosen file and records the result. _network must already be set by GetBackupFileName.
        /// </summary>
        private JsonResponse StartBackup(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);
            List<FeaturePageAction> actions = new List<FeaturePageAction>();
            try
            {
                var backupRequest = new StartBackupRestoreJsonRequest(request);

                lock (_logs) _logs.Clear();

                // Set true before the read starts, so the first poll cannot see a stale false flag
                // and report completion early.
                _controllerFunctionRunning = true;
                _controllerFunctionAborted = false;
                _controllerFunction = "backup-interface";


                // ContinueWith runs on success or failure alike; reading R.Result of a faulted
                // task throws AggregateException, which the catch below turns into the file-write
                // error message.
                _network.ZWaveJsClient.Controller.BackupNVMRaw(OnBackupProgress).ContinueWith(R =>
                {
                    try
                    {
                        if (R.Result.Success)
                        {
                            string backupDir = _network.GetNvmBackupDir();
                            // The folder is created on first use; GetRestoreFileList reports its
                            // absence rather than creating it.
                            if (!Directory.Exists(backupDir))
                            {
                                Directory.CreateDirectory(backupDir);
                            }

                            // Throws ArgumentException for a name that resolves outside the backup
                            // folder, which the catch below reports like a write failure.
                            string filename = GetBackupFilePath(backupDir, backupRequest.FileName);

                            // write the stuff
                            lock (_logs) _logs.Add(new LogLine("Writing interface data to " + filename));
                            File.WriteAllBytes(filename, R.Result.ResultPayload);

                            // Result text is set before the finally clears the running flag, so
                            // the poll that ends the run shows it.
                            _controllerFunctionMsgResult = "Backup Interface SUCCEEDED";
                        }
                        else
                        {
                            _controllerFunctionMsgResult = $"There was an error backing up the interface: {R.Result.Message}";
                        }
                    }
                    catch (Exception ex)
                    {
                        _controllerFunctionMsgResult = $"There was an error writing the interface backup data to file: {ex.Message}";
                    }
                    finally
                    {
                        // Cleared on every path, so polling always ends even when writing the file
                        // fails.
                        _controllerFunctionRunning = false;
                    }
                });

                // enable the log window and abort button
                actions.Add(new FeaturePageAction("show", "#step3-log"));
                actions.Add(new FeaturePageAction("show", "#f-step-log-detail-btn"));

                // a bit of time to update the logs before starting all over
                var src = new JsonRequest { Request = GetFuncStatusKey };
                actions.Add(new FeaturePageAction("callback", "1000", src.ToJson()));
                
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", $"Backup Interface FAILED. Please try again. - {ex.Message}"));
                actions.Add(new FeaturePageAction("set_step", "#process-stepper", "4"));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Resolves fileName against the normalised backup folder and throws when the result lies
        /// outside it or is the folder itself. The separator is trimmed and then appended once so
        /// the prefix test cannot match a sibling folder. Example: backupDir "/data/nvm" and
        /// "../x.bin" resolve to "/data/x.bin", which does not start with "/data/nvm/", so it
        /// throws; a null name makes Path.Combine throw ArgumentNullException.
        /// </summary>
        private static string GetBackupFilePath(string backupDir, string fileName)
        {
            // An empty or null folder is treated as the current directory for the check.
            string baseDir = Path.GetFullPath(string.IsNullOrEmpty(backupDir) ? "." : backupDir)
                .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(Path.Combine(baseDir, fileName));

            // Case-insensitive prefix test; the length test rejects a name that resolves to the
            // folder itself, such as "." or an empty name.
            if (!fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) || fullPath.Length == baseDir.Length)
            {
                throw new ArgumentException($"Invalid backup file name: {fileName}");
            }

            // The checked full path is not returned; the path is rebuilt from the original folder
            // and name with a "/" separator.
            return backupDir + "/" + fileName;
        }

        /// <summary>
        /// Turns byte progress into a whole percent and logs it only when it differs from the last
        /// log line. The double arithmetic avoids integer division, which would give 0 until done:
        /// 512 of 2048 bytes gives 25.
        /// </summary>
        private void OnBackupProgress(int bytesRead, int total)
        {
            try
            {
                // figure out our percent
                int percent = (int)((double)bytesRead / (double)total * 100.0);

                // say something
                var msg = $"Backup in progress: {percent}% done";

                // get the last log msg and check if it's the same. If it is, don't add
                lock (_logs)
                {
                    // LastOrDefault gives null on an empty log, and ?. makes the comparison with
                    // msg true, so the first progress line is always added.
                    var lastLog = _logs.LastOrDefault();

                    if (lastLog?.Message != msg)
                    {
                        _logs.Add(new LogLine(msg));
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Reads the selected file synchronously, then starts the restore and returns at once, with
        /// a continuation that records the result. _network must already be set by
        /// GetRestoreFileList; a rejected name or unreadable file throws here and the run goes to
        /// the summary step without starting.
        /// </summary>
        private JsonResponse StartRestore(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);
            List<FeaturePageAction> actions = new List<FeaturePageAction>();
            try
            {
                var restoreRequest = new StartBackupRestoreJsonRequest(request);

                lock (_logs) _logs.Clear();

                // Set true before the file is read, so an exception in this handler leaves it true
                // while the page jumps to step 4.
                _controllerFunctionRunning = true;
                _controllerFunctionAborted = false;
                _controllerFunction = "backup-interface";

                string filename = GetBackupFilePath(_network.GetNvmBackupDir(), restoreRequest.FileName);

                // read the stuff
                lock (_logs) _logs.Add(new LogLine("Loading interface data from " + filename));
                byte[] data = File.ReadAllBytes(filename);

                // kick off the task
                _network.ZWaveJsClient.Controller.RestoreNVM(data, OnConvertProgress, OnRestoreProgress).ContinueWith(R =>
                {
                    try
                    {
                        if (R.Result.Success)
                        {
                            _controllerFunctionMsgResult = "Restore Interface SUCCEEDED";
                        }
                        else
                        {
                            _controllerFunctionMsgResult = $"There was an error while restoring data to the interface: {R.Result.Message}";
                        }

                    }
                    catch (Exception ex)
                    {
                        _controllerFunctionMsgResult = $"There was an error while restoring data to the interface: {ex.Message}";
                    }
                    finally
                    {
                        // Cleared on every path, so the next poll shows the result and ends
                        // polling.
                        _controllerFunctionRunning = false;
                    }
                });

                // enable the log window and abort button
                actions.Add(new FeaturePageAction("show", "#step3-log"));
                actions.Add(new FeaturePageAction("show", "#f-step-log-detail-btn"));

                // a bit of time to update the logs before starting all over
                var src = new JsonRequest { Request = GetFuncStatusKey };
                actions.Add(new FeaturePageAction("callback", "1000", src.ToJson()));

            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
                actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", $"Restore Interface FAILED. Please try again. - {ex.Message}"));
                actions.Add(new FeaturePageAction("set_step", "#process-stepper", "4"));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Same percent and duplicate-suppression scheme as OnBackupProgress, with a "Restore"
        /// prefix so it never collapses with conversion lines.
        /// </summary>
        private void OnRestoreProgress(int bytesWritten, int total)
        {
            try
            {
                // figure out our percent
                int percent = (int)((double)bytesWritten / (double)total * 100.0);

                // say something
                var msg = $"Restore in progress: {percent}% done";
                
                // get the last log msg and check if it's the same. If it is, don't add
                lock (_logs)
                {
                    var lastLog = _logs.LastOrDefault();

                    if (lastLog?.Message != msg)
                    {
                        _logs.Add(new LogLine(msg));
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Same scheme again with a "Conversion" prefix; since only consecutive duplicates are
        /// skipped, interleaved conversion and restore reports each produce a line.
        /// </summary>
        private void OnConvertProgress(int bytesRead, int total)
        {
            try
            {
                // figure out our percent
                int percent = (int)((double)bytesRead / (double)total * 100.0);

                // say something
                var msg = $"Conversion in progress: {percent}% done";

                // get the last log msg and check if it's the same. If it is, don't add
                lock (_logs)
                {
                    var lastLog = _logs.LastOrDefault();

                    if (lastLog?.Message != msg)
                    {
                        _logs.Add(new LogLine(msg));
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Each poll re-renders the whole log into the table body and scrolls to the bottom, then
        /// either shows the summary and advances the stepper (when not running) or schedules the
        /// next poll after 2000.
        /// </summary>
        private JsonResponse GetStatus(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);
            List<FeaturePageAction> actions = new List<FeaturePageAction>();

            try
            {
                if (_logs.Count > 0)
                {
                    StringBuilder content = new StringBuilder();

                    List<LogLine> logs;
                    // Copied under the lock so background writers can keep appending while the
                    // HTML is built without holding the lock.
                    lock (_logs) logs = _logs.ToList();

                    foreach (var logentry in logs)
                    {
                        if (logentry.IsError)
                        {
                            // Lines marked IsError get the text-danger class so failed nodes stand
                            // out.
                            content.AppendLine("<tr><td class=\"text-danger\">" + logentry.Message + "</td></tr>");
                        }
                        else
                        {
                            content.AppendLine("<tr><td>" + logentry.Message + "</td></tr>");
                        }
                    }

                    actions.Add(new FeaturePageAction("set_html", "tbody.function-log", content.ToString()));

                    // force scrolling to the bottom
                    actions.Add(new FeaturePageAction("scroll_bot", "#step3-log-table-body"));
                }

                // An explicit result message always wins; the abort flag only picks which default
                // text is used when no result was set.
                if (!_controllerFunctionRunning)
                {
                    var msg = "";

                    if (_controllerFunctionAborted)
                    {
                        msg = string.IsNullOrEmpty(_controllerFunctionMsgResult) ? "Controller Function ABORTED." : _controllerFunctionMsgResult;
                    }
                    else
                    {
                        msg = string.IsNullOrEmpty(_controllerFunctionMsgResult) ? "Controller Function COMPLETED." : _controllerFunctionMsgResult;
                    }

                    actions.Add(new FeaturePageAction("set_text", "#f-step-summary-txt", msg));
                    actions.Add(new FeaturePageAction("next_step", "#process-stepper"));

                }
                else // still running keep calling us back
                {
                    var src = new JsonRequest { Request = GetFuncStatusKey };

                    // Later polls use a CallbackPageAction with 2000 instead of the 1000 used by
                    // the first one.
                    actions.Add(new CallbackPageAction(src.ToJson(), 2000));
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
        /// Logs and sets the abort flag. Only rebuild-routes is stopped actively: the handler waits
        /// for StopRebuildingRoutes and clears the running flag itself. Ping stops at its next node
        /// check; for the other functions only GetStatus reads the flag.
        /// </summary>
        private JsonResponse Abort(JsonRequest request)
        {
            PageActionResponse response = new PageActionResponse(request);
            List<FeaturePageAction> actions = new List<FeaturePageAction>();
            try
            {
                lock (_logs) _logs.Add(new LogLine("Aborting..."));

                _controllerFunctionAborted = true;

                switch(_controllerFunction)
                {
                    case "rebuild-routes":
                        // need to stop the rebuild
                        Task.Run(async () => await _network.ZWaveJsClient.Controller.StopRebuildingRoutes())
                            .GetAwaiter()
                            .GetResult();

                        // set our status
                        _controllerFunctionRunning = false;
                        break;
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
        /// Sorts nodes into listening or frequently listening ones to contact and the rest to skip,
        /// logs the plan, then pings the contacted nodes one at a time and logs each outcome.
        /// Example: 5 nodes, 3 listening, 2 answering give "2 out of 3 nodes successfully
        /// contacted."
        /// </summary>
        private async Task PingAllNodes()
        {
            try
            {
                // Set before the first await, so it is already true when StartSelectedFunction
                // returns and the first status poll arrives.
                _controllerFunctionRunning = true;

                // keep track of how many nodes were pinged successfully
                int successCnt = 0;

                // get list of all listening and not-listening
                HashSet<int> toSkip = new HashSet<int>();
                HashSet<int> toDo = new HashSet<int>();

                lock (_logs) _logs.Add(new LogLine("Obtaining a list of nodes to be contacted..."));

                foreach (var dev in _network.DeviceMappingsList)
                {
                    // Only nodes that are listening or frequently listening are pinged; the node
                    // ids of the rest are listed in the log as skipped.
                    if (dev.ZWaveNode.isListening || dev.ZWaveNode.IsFrequentListening())
                        toDo.Add(dev.NodeId);
                    else
                        toSkip.Add(dev.NodeId);
                }

                if (toSkip.Count > 0)
                    lock (_logs) _logs.Add(new LogLine($"{toDo.Count} nodes will be contacted, the following nodes will be skipped: {String.Join(", ", toSkip)}"));
                else
                    lock (_logs) _logs.Add(new LogLine($"{toDo.Count} nodes will be contacted."));

                // ping everything
                foreach (var mapping in _network.DeviceMappingsList)
                {
                    // Checked before each ping, so a ping already in flight finishes before the
                    // loop stops.
                    if (_controllerFunctionAborted)
                    {
                        lock (_logs) _logs.Add(new LogLine("Abort selected - stopping ping test."));
                        break;
                    }

                    if (toSkip.Contains(mapping.NodeId))
                        continue;

                    // run the test and indicate SUCCESS or FAIL
                    if (await mapping.Ping())
                    {
                        // Only successful pings raise successCnt; failures are logged as error
                        // lines, shown in red by GetStatus.
                        lock (_logs) _logs.Add(new LogLine($"Node {mapping.NodeId} (\"{mapping.FullName}\") successfully contacted."));
                        successCnt++;
                    }
                    else
                        lock (_logs) _logs.Add(new LogLine($"Node {mapping.NodeId} (\"{mapping.FullName}\") did not respond.", true));
                }

                // On abort no result is stored, so GetStatus falls back to its ABORTED text.
                if (!_controllerFunctionAborted)
                    _controllerFunctionMsgResult = $"{successCnt} out of {toDo.Count} nodes successfully contacted.";
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                // This message replaces any default summary, so the page shows the failure once
                // polling ends.
                _controllerFunctionMsgResult = $"Ping test FAILED. {ex.Message}";
            }
            finally
            {
                // Cleared even on an exception, so polling always ends; an exception stores a
                // failure message, which the page then shows as the result.
                _controllerFunctionRunning = false;
            }
        }

        /// <summary>
        /// Subscribes the progress and done handlers, sets the running flag, and waits for the
        /// server to accept the start; on refusal it clears the flag and unsubscribes. Returns true
        /// only when the start succeeded.
        /// </summary>
        private bool BeginRebuildingRoutes()
        {
            bool succeeded = false;

            try
            {
                // make sure we don't see messages from someone else's trigger
                _network.ZWaveJsClient.Controller.RebuildRoutesProgress -= RebuildRoutesProgressEventHandler;
                // Removing first makes the handler attached exactly once even if an earlier run
                // left it subscribed; removing an absent handler does nothing.
                _network.ZWaveJsClient.Controller.RebuildRoutesProgress += RebuildRoutesProgressEventHandler;

                _network.ZWaveJsClient.Controller.RebuildRoutesDone -= RebuildRoutesDoneEventHandler;
                _network.ZWaveJsClient.Controller.RebuildRoutesDone += RebuildRoutesDoneEventHandler;

                RebuildRoutesOptions options = new RebuildRoutesOptions();
                // Sleeping nodes are left out of this rebuild.
                options.includeSleeping = false;

                // Set before the start, as for a backup: a fast rebuild may report done before the
                // start's result comes back, and its handler clears the flag again.
                _controllerFunctionRunning = true;

                // Run on a pool thread and waited for synchronously, so this method returns only
                // after the server has answered the start request.
                var res = Task.Run(async () => await _network.ZWaveJsClient.Controller.BeginRebuildingRoutes(options))
                    .GetAwaiter()
                    .GetResult();

                if (res.Success)
                {
                    succeeded = true;
                }
                else
                {
                    // On failure StartSelectedFunction shows the failure message instead of polling.
                    _controllerFunctionRunning = false;
                    // remember to remove our event handler
                    _network.ZWaveJsClient.Controller.RebuildRoutesProgress -= RebuildRoutesProgressEventHandler;
                    _network.ZWaveJsClient.Controller.RebuildRoutesDone -= RebuildRoutesDoneEventHandler;
                }


            }
            catch (Exception ex)
            {
                // On an exception the flag is cleared and false is returned, so
                // StartSelectedFunction shows its failure message.
                _controllerFunctionRunning = false;
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }

            return succeeded;
        }

        /// <summary>
        /// Builds the summary from the healed, skipped and failed node lists, logs each list,
        /// unsubscribes both handlers and, in finally, clears the running flag so the next poll
        /// ends the run. Example: 1 healed, 0 skipped, 2 failed gives "Rebuild Routes COMPLETED,
        /// Healed 1 node, Failed to heal 2 nodes".
        /// </summary>
        private void RebuildRoutesDoneEventHandler(RebuildRoutesDoneArgs args)
        {
            try
            {
                lock (_logs) _logs.Add(new LogLine($"Rebuild Routes Done:"));

                // summary of the healed/skipped/failed
                _controllerFunctionMsgResult = "Rebuild Routes COMPLETED";

                // The healed count is always included, even at zero; only counts above 1 get a
                // plural "s", so 0 reads "node".
                var healStr = $"Healed {args.HealedNodes.Length} node{(args.HealedNodes.Length > 1 ? "s" : "")}";
                _controllerFunctionMsgResult += ", " + healStr;
                lock (_logs) _logs.Add(new LogLine(healStr + " (" + string.Join(", ", args.HealedNodes) + ")"));

                // Skipped and failed parts are added only when non-empty.
                if (args.SkippedNodes.Length > 0)
                {
                    var skipStr = $"Skipped {args.SkippedNodes.Length} node{(args.SkippedNodes.Length > 1 ? "s" : "")}";
                    lock (_logs) _logs.Add(new LogLine(skipStr + " (" + string.Join(", ", args.SkippedNodes) + ")"));
                    _controllerFunctionMsgResult += ", " + skipStr;
                }

                if (args.FailedNodes.Length > 0)
                {
                    var failStr = $"Failed to heal {args.FailedNodes.Length} node{(args.FailedNodes.Length > 1 ? "s" : "")}";
                    lock (_logs) _logs.Add(new LogLine(failStr + " (" + string.Join(", ", args.FailedNodes) + ")"));
                    _controllerFunctionMsgResult += ", " + failStr;
                }

                // remember to remove our event handler
                _network.ZWaveJsClient.Controller.RebuildRoutesProgress -= RebuildRoutesProgressEventHandler;
                // Unsubscribing here keeps a later rebuild from reaching this page's handlers
                // through leftover subscriptions.
                _network.ZWaveJsClient.Controller.RebuildRoutesDone -= RebuildRoutesDoneEventHandler;

            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            finally
            {
                _controllerFunctionRunning = false;
            }
        }

        /// <summary>
        /// Adds one log line per progress event with healed and pending counts; unlike the byte
        /// progress handlers it does not suppress repeated lines.
        /// </summary>
        private void RebuildRoutesProgressEventHandler(RebuildRoutesProgressArgs args)
        {
            try
            {
                lock (_logs) _logs.Add(new LogLine($"Rebuild Routes In Progress: healed {args.HealedNodes.Length} node{(args.HealedNodes.Length > 1 ? "s" : "")}, {args.PendingNodes.Length} pending node{(args.PendingNodes.Length > 1 ? "s" : "")}"));
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
        }

        /// <summary>
        /// Sends a soft reset and waits for it; returns a success or failure message in every case
        /// and does not throw, so StartSelectedFunction can use the string directly as the summary.
        /// </summary>
        private string RestartInterface()
        {
            string msg = "";
            try
            {
                ZWaveJS.NET.CMDResult res = Task.Run(async () => await _network.ZWaveJsClient.SoftReset())
                    .GetAwaiter()
                    .GetResult();


                if (res.Success)
                {
                    msg = "Restart Interface SUCCEEDED.";
                }
                else
                {
                    msg = "Restart Interface FAILED. " + res.Message;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                msg = "Restart Interface FAILED. " + ex.Message;
            }

            return msg;
        }

        /// <summary>
        /// Same shape as RestartInterface but sends a hard reset; failures, including exceptions,
        /// come back as a message rather than thrown.
        /// </summary>
        private string ResetInterface()
        {
            string msg = "";
            try
            {
                ZWaveJS.NET.CMDResult res = Task.Run(async () => await _network.ZWaveJsClient.HardReset())
                    .GetAwaiter()
                    .GetResult();

                if (res.Success)
                {
                    msg = "Reset Interface SUCCEEDED.";
                }
                else
                {
                    msg = "Reset Interface FAILED. " + res.Message;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                msg = "Reset Interface FAILED. " + ex.Message;
            }

            return msg;
        }

        #endregion Private Methods

        #region Private Classes

        /// <summary>
        /// Immutable log entry; in this class only a failed ping creates one with IsError set.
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

        #endregion Private Classes
    }
}
