/*
 * Maps a lock's Door Lock Logging command class onto one HomeSeer feature that shows the most
 * recent log entry. CreateUpdateHsFeatures finds or creates the feature. When the stored plugin
 * version is older or an update is forced, it also rebuilds a single "Get Latest Record" button
 * and one status graphic per event type, keyed by the event's byte value. Button presses and
 * polling both go through GetLatestRecord, which asks the node for a record, turns its event type,
 * timestamp and user into a text label, and writes that text plus the event byte to the feature.
 * The feature reference in _featRef is shared by every member; it stays 0 until the constructor
 * finds a feature or CreateUpdateHsFeatures creates one.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;

using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using ZWaveJS.NET;
using HSPI_ZWavePlus.Util;
using Newtonsoft.Json;

namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingDoorLockLogging : FeatureMappingBase
    {
        /// <summary>
        /// Reference of the HomeSeer feature this mapping drives; 0 means none has been found or
        /// created yet, and GetFeatureRefs then reports nothing.
        /// </summary>
        private int _featRef;

        public FeatureMappingDoorLockLogging(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds)
            : base(network, node, endpoint, cc, valueIds)
        {
            // Reuses a feature already on the device if FindHsFeature matches one with empty
            // property keys; a null result leaves the reference at 0, so CreateUpdateHsFeatures
            // creates the feature later.
            _featRef = FindHsFeature(dev, "", "")?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            try
            {
                // Update legacy feature if requested
                if (updateLegacyDev)
                {
                    // Only a positive reference from the legacy update replaces the current one; 0
                    // or a negative result keeps whatever the constructor found.
                    int refId = UpdateLegacyHsFeature(dev, "Door Lock Logging", "", "", -1, -1, -1);
                    if (refId > 0)
                        _featRef = refId;
                }

                // Create a new feature if necessary
                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                    _featRef = CreateHsFeature(dev, "Door Lock Logging", 0, "", "");

                // Update the device if the plugin has been updated since this device was last updated
                var lastUpdated = Utils.GetDeviceVersion(_featRef);

                // Rebuilds when no version was ever stored, when the stored version is older than
                // the running entry assembly's version, or when forced; otherwise the existing
                // controls and graphics are left untouched.
                if ((lastUpdated == null || lastUpdated < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
                {
                    // Clearing first keeps repeated rebuilds from stacking duplicate buttons and
                    // graphics on the same feature.
                    _hs.ClearStatusControlsByRef(_featRef);
                    _hs.ClearStatusGraphicsByRef(_featRef);

                    // Add control to get last record
                    var sc = new StatusControl(EControlType.Button) { Label = "Get Latest Record", TargetValue = 0 };
                    // The button's target value is never read, because HandleControlRequest
                    // fetches the latest record whatever value arrives.
                    _hs.AddStatusControlToFeature(_featRef, sc);

                    // Add blank status graphic
                    var sg = new StatusGraphic("images/HomeSeer/status/unknown.png", 0, "(Not Set)");
                    // Value 0 matches the initial value given to CreateHsFeature and is free
                    // because the event enum starts at 1, so a feature that has never fetched a
                    // record shows "(Not Set)".
                    _hs.AddStatusGraphicToFeature(_featRef, sg);

                    // Add enum status graphics
                    foreach (EDoorLockLoggingEventType flag in Enum.GetValues(typeof(EDoorLockLoggingEventType)))
                    {
                        // Each graphic's value is the event's byte, the same number
                        // GetLatestRecord writes as the feature value, so the shown image and
                        // label follow the last event; for example LockAuto is 0x0a, value 10,
                        // with the locked image and "Auto Locked".
                        sg = new StatusGraphic(GetImage(flag), (byte)flag, GetLabel(flag));
                        _hs.AddStatusGraphicToFeature(_featRef, sg);
                    }

                    Utils.SetDeviceType(_featRef, EApiType.Feature, 0, 0, "", CommandClassName);
                    // Storing the running version makes the check above skip the rebuild on later
                    // calls until the plugin version rises or an update is forced.
                    Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed, so the caller carries on and _featRef keeps
                // whatever value it had reached before the exception.
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Returns the one feature reference, or an empty list while none exists.
        /// </summary>
        public override List<int> GetFeatureRefs()
        {
            var refs = new List<int>();

            if (_featRef > 0)
                refs.Add(_featRef);

            return refs;
        }

        public override async Task HandleControlRequest(ControlEvent cc)
        {
            // The control's value is ignored; any press triggers a fresh read, and the success
            // flag is discarded.
            await GetLatestRecord();
        }

        public override async Task<bool> HandlePollingRequest(int featRef)
        {
            // The featRef argument is not checked because this mapping owns only one feature; the
            // result is true only when a record was fetched and written.
            return await GetLatestRecord();
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            // This feature's value comes only from GetLatestRecord, so pushed value updates are
            // just logged.
            Logger.LogDebug("Received unexpected value update for Door Lock Logging CC");
        }

        /// <summary>
        /// Asks the node for a log record, builds the label and writes it. Returns false on a
        /// failed command, a missing record or any exception, and true otherwise, even when the
        /// timestamp could not be parsed.
        /// </summary>
        private async Task<bool> GetLatestRecord()
        {
            var ok = true;

            try
            {
                // Calls the command class API method getRecord with argument 0 and waits at most
                // 30 seconds for the result.
                var cmdRes = await _node.InvokeCCAPI(_cc.id, "getRecord", 0).WaitCmdAsync(TimeSpan.FromSeconds(30));

                if (cmdRes.Success)
                {
                    // A payload that is not a JSON object makes the as-cast null, so the ToObject
                    // call throws and the catch block returns false.
                    var record = (cmdRes.ResultPayload as Newtonsoft.Json.Linq.JObject).ToObject<GetRecordResponse>();

                    if (record != null && record.Record != null)
                    {
                        // The label starts as the event text; the time and user parts are appended
                        // to it below.
                        var timestampLabel = GetLabel(record.Record.EventType);

                        // RoundtripKind keeps any zone information from the text, so a UTC
                        // timestamp converts correctly; ToLocalTime treats a timestamp with no
                        // zone as UTC.
                        if (DateTime.TryParse(record.Record.Timestamp, null, System.Globalization.DateTimeStyles.RoundtripKind, out var ts))
                        {
                            // A parsed DateTime.MinValue counts as no time, so no time part is
                            // appended for it.
                            if (ts > DateTime.MinValue)
                            {
                                // Convert to local time
                                var localTs = ts.ToLocalTime();

                                Logger.LogDebug($"Door lock logging timestamp {ts} converted to local time {localTs}");

                                // Example: an Auto Locked event at 14:05 local time today reads
                                // "Auto Locked Today at 2:05:00 PM" under an en-US culture;
                                // yesterday's events use "Yesterday at", and older ones use the
                                // short date.
                                if (localTs.Date == DateTime.Today)
                                {
                                    timestampLabel += " Today at ";
                                }
                                else if (localTs.Date == DateTime.Now.Subtract(new TimeSpan(1, 0, 0, 0)).Date)
                                {
                                    timestampLabel += " Yesterday at ";
                                }
                                else
                                {
                                    timestampLabel += $" on {localTs.ToShortDateString()} at ";
                                }

                                timestampLabel += localTs.ToLongTimeString();
                            }
                        }
                        else
                        {
                            // An unparsable timestamp only drops the time part; the label is still
                            // written and the method still returns true.
                            Logger.LogWarning($"Failed to parse timestamp {record.Record.Timestamp} from door lock logging record.");
                        }

                        // Without a user id the label ends after the time part.
                        if (record.Record.UserId != null)
                        {
                            // Check for a user code alias
                            var userCodeAlias = DeviceMapping.GetUserCodeAlias(record.Record.UserId.Value);

                            // Example: user id 3 with no alias appends " User ID = 3"; with an
                            // alias it appends " User = " followed by the alias text.
                            if (string.IsNullOrEmpty(userCodeAlias))
                                timestampLabel += " User ID = " + record.Record.UserId.ToString();
                            else
                                timestampLabel += " User = " + userCodeAlias;
                        }

                        // The text is written first, then the numeric value; that value is the
                        // event's byte and matches a status graphic added in
                        // CreateUpdateHsFeatures.
                        _hs.UpdateFeatureValueStringByRef(_featRef, timestampLabel);
                        _hs.UpdateFeatureValueByRef(_featRef, (byte)record.Record.EventType);
                    }
                    else
                    {
                        Logger.LogWarning($"Latest door lock logging record for node {_node.id} returned null.");
                        ok = false;
                    }
                }
                else
                {
                    Logger.LogWarning($"Failed getting latest door lock logging record for node {_node.id}; {cmdRes.Message}");
                    ok = false;
                }
            }
            catch (Exception ex)
            {
                ok = false;
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }

            return ok;
        }

        /// <summary>
        /// Picks the locked image for the lock events and LockSecured, and the unlocked image for
        /// the unlock events and LockUnsecured. Everything else, such as illegal codes, user code
        /// changes, battery events and Unknown, gets the no-status image.
        /// </summary>
        private string GetImage(EDoorLockLoggingEventType eventType)
        {
            switch (eventType)
            {
                case EDoorLockLoggingEventType.LockCode:
                case EDoorLockLoggingEventType.LockButton:
                case EDoorLockLoggingEventType.LockCodeOutOfSchedule:
                case EDoorLockLoggingEventType.LockManual:
                case EDoorLockLoggingEventType.LockAuto:
                case EDoorLockLoggingEventType.LockRemoteCode:
                case EDoorLockLoggingEventType.LockRemote:
                case EDoorLockLoggingEventType.LockRemoteCodeOutOfSchedule:
                case EDoorLockLoggingEventType.LockManual2:
                case EDoorLockLoggingEventType.LockSecured:
                    return "images/HomeSeer/status/locked.gif";

                case EDoorLockLoggingEventType.UnlockCode:
                case EDoorLockLoggingEventType.UnlockButton:
                case EDoorLockLoggingEventType.UnlockCodeOutOfSchedule:
                case EDoorLockLoggingEventType.UnlockManual:
                case EDoorLockLoggingEventType.UnlockAuto:
                case EDoorLockLoggingEventType.UnlockRemoteCode:
                case EDoorLockLoggingEventType.UnlockRemote:
                case EDoorLockLoggingEventType.UnlockRemoteCodeOutOfSchedule:
                case EDoorLockLoggingEventType.UnlockManual2:
                case EDoorLockLoggingEventType.LockUnsecured:
                    return "images/HomeSeer/status/unlocked.gif";

                default:
                    return "images/HomeSeer/status/nostatus.gif";
            }
        }

        /// <summary>
        /// Returns the display text for an event; any value outside the named cases, Unknown
        /// included, reads "Unknown Event".
        /// </summary>
        private string GetLabel(EDoorLockLoggingEventType eventType)
        {
            switch (eventType)
            {
                case EDoorLockLoggingEventType.LockCode:
                    return "Locked via Access Code";

                case EDoorLockLoggingEventType.UnlockCode:
                    return "Unlocked via Access Code";

                case EDoorLockLoggingEventType.LockButton:
                    return "Locked via Lock Button";

                case EDoorLockLoggingEventType.UnlockButton:
                    return "Unlocked via Unlock Button";

                case EDoorLockLoggingEventType.LockCodeOutOfSchedule:
                    return "Out of Schedule Lock Attempt via Access Code";

                case EDoorLockLoggingEventType.UnlockCodeOutOfSchedule:
                    return "Out of Schedule Unlock Attempt via Access Code";

                case EDoorLockLoggingEventType.IllegalCode:
                    return "Illegal Access Code Entered";

                case EDoorLockLoggingEventType.LockManual:
                    return "Manually Locked";

                case EDoorLockLoggingEventType.UnlockManual:
                    return "Manually Unlocked";

                case EDoorLockLoggingEventType.LockAuto:
                    return "Auto Locked";

                case EDoorLockLoggingEventType.UnlockAuto:
                    return "Auto Unlocked";

                case EDoorLockLoggingEventType.LockRemoteCode:
                    return "Locked via Remote Access Code";

                case EDoorLockLoggingEventType.UnlockRemoteCode:
                    return "Unlocked via Remote Access Code";

                case EDoorLockLoggingEventType.LockRemote:
                    return "Locked via Remote";

                case EDoorLockLoggingEventType.UnlockRemote:
                    return "Unlocked via Remote";

                case EDoorLockLoggingEventType.LockRemoteCodeOutOfSchedule:
                    return "Out of Schedule Lock Attempt via Remote Access Code";

                case EDoorLockLoggingEventType.UnlockRemoteCodeOutOfSchedule:
                    return "Out of Schedule Unlock Attempt via Remote Access Code";

                case EDoorLockLoggingEventType.RemoteIllegalCode:
                    return "Illegal Remote Access Code";

                case EDoorLockLoggingEventType.LockManual2:
                    return "Manually Locked (2)";

                case EDoorLockLoggingEventType.UnlockManual2:
                    return "Manually Unlocked (2)";

                case EDoorLockLoggingEventType.LockSecured:
                    return "Lock Secured";

                case EDoorLockLoggingEventType.LockUnsecured:
                    return "Lock Unsecured";

                case EDoorLockLoggingEventType.UserCodeAdded:
                    return "User Code Added";

                case EDoorLockLoggingEventType.UserCodeDeleted:
                    return "User Code Deleted";

                case EDoorLockLoggingEventType.AllUserCodesDeleted:
                    return "All User Codes Deleted";

                case EDoorLockLoggingEventType.MasterCodeChanged:
                    return "Master Code Changed";

                case EDoorLockLoggingEventType.UserCodeChanged:
                    return "User Code Changed";

                case EDoorLockLoggingEventType.LockReset:
                    return "Lock Reset";

                case EDoorLockLoggingEventType.ConfigurationChanged:
                    return "Configuration Changed";

                case EDoorLockLoggingEventType.LowBattery:
                    return "Low Battery";

                case EDoorLockLoggingEventType.NewBattery:
                    return "New Battery Installed";

                default:
                    return "Unknown Event";
            }
        }

        /// <summary>
        /// Event codes as bytes, which double as the feature value and the status graphic values.
        /// They start at 1 so that 0 stays free for "(Not Set)", and every member, Unknown
        /// included, gets a graphic.
        /// </summary>
        public enum EDoorLockLoggingEventType : byte
        {
            LockCode = 0x01,
            UnlockCode = 0x02,
            LockButton = 0x03,
            UnlockButton = 0x04,
            LockCodeOutOfSchedule = 0x05,
            UnlockCodeOutOfSchedule = 0x06,
            IllegalCode = 0x07,
            LockManual = 0x08,
            UnlockManual = 0x09,
            LockAuto = 0x0a,
            UnlockAuto = 0x0b,
            LockRemoteCode = 0x0c,
            UnlockRemoteCode = 0x0d,
            LockRemote = 0x0e,
            UnlockRemote = 0x0f,
            LockRemoteCodeOutOfSchedule = 0x10,
            UnlockRemoteCodeOutOfSchedule = 0x11,
            RemoteIllegalCode = 0x12,
            LockManual2 = 0x13,
            UnlockManual2 = 0x14,
            LockSecured = 0x15,
            LockUnsecured = 0x16,
            UserCodeAdded = 0x17,
            UserCodeDeleted = 0x18,
            AllUserCodesDeleted = 0x19,
            MasterCodeChanged = 0x1a,
            UserCodeChanged = 0x1b,
            LockReset = 0x1c,
            ConfigurationChanged = 0x1d,
            LowBattery = 0x1e,
            NewBattery = 0x1f,
            Unknown = 0x20
        }

        /// <summary>
        /// Shape of the record inside the getRecord payload; the JSON names map onto these
        /// properties, and eventType is deserialized into the event enum.
        /// </summary>
        private class DoorLockLoggingRecord
        {
            [JsonProperty("timestamp")]
            public string Timestamp { get; internal set; }

            [JsonProperty("eventType")]
            public EDoorLockLoggingEventType EventType { get; internal set; }

            [JsonProperty("label")]
            public string Label { get; internal set; }

            [JsonProperty("userId")]
            public int? UserId { get; internal set; }

            [JsonProperty("userCode")]
            public string UserCode { get; internal set; }
        }

        /// <summary>
        /// Wrapper for the payload, whose record sits under the "response" key; a missing key
        /// leaves Record null, and GetLatestRecord then returns false.
        /// </summary>
        private class GetRecordResponse
        {
            [JsonProperty("response")]
            public DoorLockLoggingRecord Record { get; internal set; }
        }
    }
}
