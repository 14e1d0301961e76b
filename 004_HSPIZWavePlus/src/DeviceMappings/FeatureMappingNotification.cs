/*
 * Maps a Z-Wave Notification command class endpoint onto HomeSeer status features, one feature per
 * notification type. The constructor indexes the device's existing features by their "property"
 * extra data, or by "property-property_key" when a key is present. CreateUpdateHsFeatures works
 * out the supported event ids for each notification type, either from cached supported-types and
 * supported-events values or from value metadata states. It then rebuilds each feature's status
 * graphics and Idle button when the feature's stored version is older than the running assembly,
 * or when an update is forced. HandleNotification and HandleValueUpdate write incoming event ids
 * to the feature keyed by the notification label or value property, and HandleControlRequest turns
 * the Idle button into a manual-idle command plus a local reset to 0.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using ZWaveJS.NET;
namespace HSPI_ZWavePlus.DeviceMappings
{
    internal class FeatureMappingNotification : FeatureMappingBase
    {
        /// <summary>
        /// Value 0 serves both as the Idle status graphic and as the Idle button's target;
        /// HandleControlRequest ignores every other control value.
        /// </summary>
        private const int CONTROL_IDLE = 0;
        private const string PROPERTY_ALARM_TYPE = "alarmType";
        private const string PROPERTY_ALARM_LEVEL = "alarmLevel";
        private const string PROPERTY_WATER_ALARM = "Water Alarm";
        private const string PROPERTY_ACCESS_CONTROL = "Access Control";
        private const string PROPERTY_HOME_SECURITY = "Home Security";
        private const string PROPERTY_KEY_DOOR_STATE_SIMPLE = "Door state (simple)";

        /// <summary>
        /// Keypad lock (5) and unlock (6) events of Access Control (6) get one extra state per
        /// user, encoded as event*1000+userId. For example, unlock by user 12 becomes 6012.
        /// CreateUpdateHsFeatures and HandleNotification must keep using the same encoding.
        /// </summary>
        private const int NOTIFICATION_TYPE_ACCESS_CONTROL = 6;
        private const int EVENT_ID_KEYPAD_LOCK_OPERATION = 5;
        private const int EVENT_ID_KEYPAD_UNLOCK_OPERATION = 6;

        /// <summary>
        /// Feature refs keyed by notification property name. Features found in the constructor that
        /// carry a property_key are keyed "property-property_key" instead, and such keys are never
        /// matched by the notification handlers.
        /// </summary>
        private Dictionary<string, int> _featRefs;
        /// <summary>
        /// Notification type to supported event ids; refilled by every CreateUpdateHsFeatures call.
        /// </summary>
        private Dictionary<int, List<int>> _supportedEvents;

        public FeatureMappingNotification(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds) : base(network, node, endpoint, cc, valueIds)
        {
            //Get all Notification status features from HsDevice in order to
            //keep those ref when updating the feature
            var features = FindAllHsFeature(dev);
            _supportedEvents = new Dictionary<int, List<int>>();
            _featRefs = new Dictionary<string, int>();
            foreach (var feat in features)
            {
                var property = feat.GetExtraData("property");
                var propertyKey = feat.GetExtraData("property_key");
                // A feature with property "Home Security" and no key is stored under "Home
                // Security"; with a key it becomes "Home Security-<key>".
                var key = string.IsNullOrEmpty(propertyKey) ? property : $"{property}-{propertyKey}";
                _featRefs[key] = feat.Ref;
            }
        }


        /// <summary>
        /// Reads supportedNotificationTypes from the node's value cache, then
        /// supportedNotificationEvents for each type. Returns false only when the type list is
        /// missing or an exception is thrown. In that case the caller falls back to metadata
        /// states, which adds to whatever entries were filled before the failure.
        /// </summary>
        private bool GetSupportedEvents()
        {
            var success = true;
            try
            {
                _supportedEvents.Clear();
                var vid = new ValueID { endpoint = _endpoint.index, commandClass = _cc.id, property = "supportedNotificationTypes" };
                var supportedNotificationTypes = _node.GetValueFromCache2<List<int>>(vid);
                if (supportedNotificationTypes != null)
                {
                    foreach (var notificationType in supportedNotificationTypes)
                    {
                        var vid2 = new ValueID { endpoint = _endpoint.index, commandClass = _cc.id, property = "supportedNotificationEvents", propertyKey = notificationType };
                        var supportedNotificationEvents = _node.GetValueFromCache2<List<int>>(vid2);
                        if (supportedNotificationEvents != null)
                        {
                            _supportedEvents[notificationType] = supportedNotificationEvents;
                        }
                        else
                        {
                            //set all event supported for known notification type;
                            Logger.LogWarning($"Failed getting supported events for notification type {notificationType} for node {_node.id}, assuming it supports all events.");
                            // When a type's event list is missing, every event key and every
                            // variable state key in the NotificationTypes table for that type is
                            // assumed supported. A type not found in the table gets an empty list.
                            _supportedEvents[notificationType] = new List<int>();
                            var ntype = NotificationTypes.Get(notificationType);
                            if (ntype?.Events != null)
                            {
                                foreach (var id in ntype.Events.Keys)
                                {
                                    // Table keys are hex strings, so base 16 parsing turns "0x08"
                                    // into 8.
                                    _supportedEvents[notificationType].Add(Convert.ToInt32(id, 16));
                                }
                            }
                            if (ntype?.Variables != null)
                            {
                                foreach (var v in ntype.Variables)
                                {
                                    if (v.States != null)
                                    {
                                        foreach (var id in v.States.Keys)
                                        {
                                            _supportedEvents[notificationType].Add(Convert.ToInt32(id, 16));
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    Logger.LogWarning($"Failed getting supported notification types for node {_node.id}");
                    success = false;
                }

            }
            catch (Exception ex)
            {
                success = false;
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
            return success;
        }

        /// <summary>
        /// Fallback source of event ids built from the metadata of every value id of this endpoint.
        /// Only values whose metadata names a notificationType and lists states are used. State
        /// keys are parsed as decimal here, and key 0 is skipped because Idle is added separately
        /// as CONTROL_IDLE.
        /// </summary>
        private void GetSupportedEventsFromValues()
        {
            foreach (var vid in _valueIds)
            {
                var notificationType = 0;
                var label = "";
                Dictionary<string, string> states = null;
                GetValueMetada(vid, ref label, ref notificationType, ref states);
                
                if (notificationType > 0 && states != null)
                {
                    if (!_supportedEvents.ContainsKey(notificationType))
                    {
                        _supportedEvents[notificationType] = new List<int>();
                    }
                    foreach (var s in states)
                    {
                        var eventId = Convert.ToInt32(s.Key);
                        if (eventId > 0)
                        {
                            _supportedEvents[notificationType].Add(eventId);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Overwrites each ref output only when the metadata provides it, so callers' defaults (0,
        /// "", null) survive and notificationType 0 means "no type". Exceptions are logged and
        /// swallowed, which can leave the outputs partly filled.
        /// </summary>
        private void GetValueMetada(ValueID vid, ref string label, ref int notificationType, ref Dictionary<string, string> states)
        {
            try
            {
                var vmd = _node.GetValueMetadataFromCache(vid);
                if (vmd != null)
                {
                    if (vmd.ccSpecific != null && vmd.ccSpecific.ContainsKey("notificationType"))
                    {
                        notificationType = Convert.ToInt32(vmd.ccSpecific["notificationType"]);
                    }
                    if (!string.IsNullOrEmpty(vmd.label))
                    {
                        label = vmd.label;
                    }
                    if (vmd.states != null)
                    {
                        states = vmd.states;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Fills _supportedEvents first, then for each notification type finds or creates its
        /// feature and, behind the version gate, rebuilds its graphics and Idle control.
        /// </summary>
        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            //Try to get supported events when initially creating features
            if (!GetSupportedEvents())
            {
                //fallback to use metadata states
                GetSupportedEventsFromValues();
            }
            foreach (var notification in _supportedEvents)
            {
                try
                {
                    var notiType = NotificationTypes.Get(notification.Key);
                    // A type missing from the table, such as 153, gets the property
                    // "UNKNOWN_0x99".
                    var property = notiType?.Name ?? $"UNKNOWN_0x{notification.Key:x2}";
                    var name = (property + " Notification").ToTitleCase();
                    //Special case for HSPS100 motion sensor
                    if (_node.IsHSPS100() && notification.Key == 0x07)
                    {
                        // The same HSPS100 and type 0x07 test appears again for the Idle state and
                        // for event 0x08, so all three checks must stay in step.
                        name = "Presence";
                    }

                    //This will either find an existing or create an unassociated status feature
                    if (updateLegacyDev)
                    {
                        // A legacy feature ref above 0 replaces any ref found by the constructor
                        // for this property.
                        var legacyFeatRef = UpdateLegacyHsFeature(dev, name, property, "", notification.Key, -1, -1);
                        if (legacyFeatRef > 0)
                        {
                            _featRefs[property] = legacyFeatRef;
                        }
                    }

                    // A new feature is created when none is known or when HomeSeer no longer has
                    // the stored ref.
                    if (!_featRefs.ContainsKey(property) || !_hs.DoesRefExist(_featRefs[property]))
                    {
                        _featRefs[property] = CreateHsFeature(dev, name, 0, property, "");
                    }

                    var ver = Utils.GetDeviceVersion(_featRefs[property]);
                    // Graphics and controls are rebuilt only if the feature has no stored version,
                    // an older one than the entry assembly, or forceUpdate is set. Changes to the
                    // states therefore reach existing features only after a version increase or a
                    // forced update.
                    if ((ver == null || ver < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
                    {
                        // Clearing before re-adding keeps a rebuild from duplicating states and
                        // controls.
                        _hs.ClearStatusControlsByRef(_featRefs[property]);
                        _hs.ClearStatusGraphicsByRef(_featRefs[property]);
                        //Update status graphics to match current versions
                        if (notification.Value != null)
                        {
                            //Add Idle status
                            string stateName, image;
                            if (_node.IsHSPS100() && notification.Key == 0x07)
                            {
                                stateName = "No Presence";
                                image = "images/HomeSeer/status/nomotion.gif";
                            }
                            else
                            {
                                stateName = "Idle";
                                image = GetImage(property, stateName);
                            }
                            StatusGraphic toAdd = new StatusGraphic(image, CONTROL_IDLE, stateName);
                            _hs.AddStatusGraphicToFeature(_featRefs[property], toAdd);
                            foreach (var eventId in notification.Value)
                            {
                                // Event 8 becomes "0x08", the same two-digit hex form used as keys
                                // in the NotificationTypes tables.
                                var eventIdHex = "0x" + eventId.ToString("x2");
                                var eventValue = Convert.ToDouble(eventId);
                                Dictionary<string, string> toAddVarStates = null;
                                stateName = "Unknown";
                                //Check if this is one of the events
                                if (notiType?.Events != null && notiType.Events.ContainsKey(eventIdHex))
                                {
                                    stateName = notiType.Events[eventIdHex].Label;
                                }
                                //Check if in one of the variables
                                else if (notiType?.Variables != null)
                                {
                                    // The first variable whose states contain the id supplies the
                                    // label; later variables are not checked.
                                    foreach (var v in notiType.Variables)
                                    {
                                        if (v?.States != null && v.States.ContainsKey(eventIdHex))
                                        {
                                            stateName = v.States[eventIdHex].Label;
                                            //Check if the variable contains an enum type
                                            if (v.States[eventIdHex].Params?.Type == "enum" && 
                                                v.States[eventIdHex].Params?.Values?.Count > 0)
                                            {
                                                toAddVarStates = v.States[eventIdHex].Params.Values;
                                            }
                                            break;
                                        }
                                    }
                                }

                                //Special case for HSPS100 motion sensor
                                if (_node.IsHSPS100() && notification.Key == 0x07 && eventId == 0x08)
                                {
                                    stateName = "Presence";
                                    image = "images/HomeSeer/status/motion.gif";
                                }
                                else
                                {
                                    //remove (location provided) from clear state name
                                    stateName = stateName.Replace(" (location provided)", "");
                                    // The image is picked from the cleaned label, so a "(location
                                    // provided)" variant gets the same image as the plain state.
                                    image = GetImage(property, stateName);
                                }
                                
                                // The plain event state uses the event id itself as its value,
                                // matching what HandleNotification writes.
                                toAdd = new StatusGraphic(image, eventValue, stateName);
                                _hs.AddStatusGraphicToFeature(_featRefs[property], toAdd);

                                //Add a separate state for each value of the enum variable
                                if (toAddVarStates != null)
                                {
                                    foreach (var kv in toAddVarStates)
                                    {
                                        // A value that already begins with the state name is used
                                        // as is; otherwise "Door state" with value "Window open"
                                        // becomes "Door state - Window open".
                                        var varStateName = kv.Value.StartsWith(stateName) ? kv.Value : stateName + " - " + kv.Value;
                                        // The event id goes in the high byte and the hex enum key
                                        // in the low byte. For example, event 0x0A with key "0x02"
                                        // gives 10<<8 | 2 = 2562.
                                        var varEventVaule = eventId << 8 | Convert.ToInt32(kv.Key, 16);
                                        toAdd = new StatusGraphic(image, varEventVaule, varStateName);
                                        _hs.AddStatusGraphicToFeature(_featRefs[property], toAdd);
                                    }
                                }

                                //Special-case for Access Control event listing the locking user as a separate state
                                if (notification.Key == NOTIFICATION_TYPE_ACCESS_CONTROL)
                                {
                                    if (eventId == EVENT_ID_KEYPAD_LOCK_OPERATION || eventId == EVENT_ID_KEYPAD_UNLOCK_OPERATION)
                                    {
                                        // Blocks synchronously on the asynchronous user-code
                                        // fetch, once for the lock event and once for the unlock
                                        // event.
                                        var codes = Task.Run(async () => { return await DeviceMapping.GetAllUserCodes(); }).GetAwaiter().GetResult();
                                        foreach (var code in codes.Values)
                                        {
                                            // Uses the code's alias when set, otherwise "User
                                            // <id>".
                                            var stateName2 = string.IsNullOrEmpty(code.Alias) ? $"{stateName} (User {code.Id})" : $"{stateName} ({code.Alias})";
                                            // Math.Pow(10, 3) is 1000, so lock event 5 with user 3
                                            // gives 5003.
                                            eventValue = eventId * (int)Math.Pow(10, 3) + code.Id;
                                            toAdd = new StatusGraphic(image, eventValue, stateName2);
                                            _hs.AddStatusGraphicToFeature(_featRefs[property], toAdd);
                                        }
                                    }
                                }
                            }
                        }
                        
                        //Add Idle control
                        var control = new StatusControl(EControlType.Button)
                        {
                            Label = "Idle",
                            TargetValue = CONTROL_IDLE
                        };
                        // The Idle button is added even when the type has no event list.
                        _hs.AddStatusControlToFeature(_featRefs[property], control);
                        int devTypeCode = 0;
                        int devSubTypeCode = 0;
                        Utils.SetDeviceType(_featRefs[property], (HomeSeer.PluginSdk.Devices.Identification.EApiType)0x201, devTypeCode, devSubTypeCode, "", CommandClassName);
                        // Storing the current assembly version makes the next call skip the
                        // rebuild unless forced.
                        Utils.SetDeviceVersion(_featRefs[property], Assembly.GetEntryAssembly().GetName().Version);
                    }
                }
                catch (Exception ex)
                {
                    // A failure for one notification type is logged, and the loop goes on with the
                    // next type.
                    Logger.LogError(ex.Message);
                    Logger.LogDebug(ex.ToString());
                }
            }
        }

        /// <summary>
        /// Includes every ref found by the constructor as well as those created or updated later.
        /// </summary>
        public override List<int> GetFeatureRefs()
        {
            return _featRefs.Values.ToList();
        }

        /// <summary>
        /// The notification label must equal the property used as the feature key, for example
        /// "Home Security". Its event id becomes the feature value, so event 8 sets the value to 8
        /// and matches the graphic added for that event.
        /// </summary>
        public override void HandleNotification(JObject args)
        {
            if (args == null)
            {
                return;
            }
            if (args.ContainsKey("event") && args.ContainsKey("label"))
            {
                //The property label, i.e. 'Home Security'
                string property = (string)args["label"];
                int evt = (int)args["event"];
                //Access Control needs special-case handling for user  because the value depends
                //on a extra param 'userId'
                if(property == PROPERTY_ACCESS_CONTROL)
                {
                    if(evt == EVENT_ID_KEYPAD_LOCK_OPERATION ||
                        evt == EVENT_ID_KEYPAD_UNLOCK_OPERATION)
                    {
                        // Without a userId parameter, the plain event value 5 or 6 is written.
                        // With userId 7 and event 6, the value is 6007.
                        if(args.ContainsKey("parameters") && ((JObject)args["parameters"]).ContainsKey("userId"))
                        {
                            int userId = (int)args["parameters"]["userId"];
                            evt = evt * (int)Math.Pow(10, 3) + userId;
                        }
                    }
                }
                
                // Labels with no known feature, or with a ref of 0, are ignored.
                if (_featRefs.ContainsKey(property) && _featRefs[property] > 0)
                {
                    _hs.UpdateFeatureValueByRef(_featRefs[property], evt);
                }
            }
        }

        public override void HandleValueNotification(ValueNotificationArgs vn)
        {
            //Handled by HandleNotification()
        }

        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            // Routes by the raw property only, so a value update reaches the per-type feature
            // whose key equals that property.
            var prop = Convert.ToString(vu.property);
            if (_featRefs.ContainsKey(prop) && _featRefs[prop] > 0)
            {
                _hs.UpdateFeatureValueByRef(_featRefs[prop], Convert.ToDouble(vu.NewValue));
            }
        }

        /// <summary>
        /// Acts only on the Idle button (value 0). It looks up the variable name for the feature's
        /// current value, sends a manual-idle command with a 2 second wait if a matching value id
        /// exists, and then sets the feature to 0 whether the command succeeded or not. An
        /// exception before the reset is logged, and the feature keeps its value.
        /// </summary>
        public override async Task HandleControlRequest(ControlEvent cc)
        {
            if (cc.ControlValue != CONTROL_IDLE)
            {
                return;
            }
            //To use the Manually Idle Notification Value we need
            //to find the property key
            try
            {
                var property = cc.TargetRef.GetExtraData("property");
                var feat = _hs.GetFeatureByRef(cc.TargetRef);
                var propertyKey = NotificationTypes.GetVariableNameFromEventId(property, (int)feat.Value);
                   
                //find the corresponding valueId
                ValueID vid = null;
                if (!string.IsNullOrEmpty(property) && !string.IsNullOrEmpty(propertyKey))
                {
                    // Both sides are compared as strings, so the value id must carry exactly the
                    // same property and property key.
                    vid = _valueIds.FirstOrDefault(v => (string)v.property == property &&
                                        (string)v.propertyKey == propertyKey);
                }

                if (vid != null)
                {
                    Logger.LogDebug("Manually idling notification value for " + vid.ToMyString());
                    var resp = await _node.ManuallyIdleNotificationValue(vid).WaitCmdAsync(TimeSpan.FromSeconds(2));
                    if (resp.Success)
                    {
                        Logger.LogDebug("Manually idling notification value succeeded");
                    }
                    else
                    {
                        Logger.LogWarning("Failed manually idling notification value for " + vid.ToMyString());
                    }
                }
                // This reset also runs when no value id matched, so the HomeSeer feature is
                // cleared locally even without a device command.
                Logger.LogDebug("Reset notification feature value to 0");
                _hs.UpdateFeatureValueByRef(cc.TargetRef, CONTROL_IDLE);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Picks an image from the lowercased state name. Idle and "no event" win for every
        /// property. For Access Control, "unlock" is tested before "lock" because "unlock" contains
        /// "lock", and other Access Control states fall through to the generic checks. A Water
        /// Alarm state always returns either the water or the alarm image, and the default is
        /// nostatus.gif.
        /// </summary>
        private string GetImage(string property, string state)
        {
            var tmp = state.ToLower();
            if (tmp == "idle" || tmp == "no event")
            {
                return "images/HomeSeer/status/noevent.png";
            }
            else if (property == PROPERTY_ACCESS_CONTROL)
            {
                if (tmp.Contains("unlock"))
                {
                    return "images/HomeSeer/status/unlocked.gif";
                }
                else if (tmp.Contains("lock"))
                {
                    return "images/HomeSeer/status/locked.gif";
                }
            }
            else if (property == PROPERTY_WATER_ALARM)
            {
                if (tmp.Contains("leak detected"))
                {
                    return "images/HomeSeer/status/water.gif";
                }
                else
                {
                    return "images/HomeSeer/status/alarm.png";
                }
            }

            // The generic checks run in order and the first match wins, so "Motion detected"
            // returns the motion image and "Door/Window open" returns open.png.
            if (tmp.Contains("motion"))
            {
                return "images/HomeSeer/status/motion.gif";
            }
            else if (tmp.Contains("intrusion"))
            {
                return "images/HomeSeer/status/intrusion.png";
            }
            else if (tmp.Contains("open"))
            {
                return "images/HomeSeer/status/open.png";
            }
            else if (tmp.Contains("closed"))
            {
                return "images/HomeSeer/status/closed.png";
            }
            else if (tmp.Contains("tampering"))
            {
                return "images/HomeSeer/status/tamperingcoverremoved.png";
            }
            else if (tmp.Contains("overheat"))
            {
                return "images/HomeSeer/status/Heat.png";
            }
            else if (tmp.Contains("underheat"))
            {
                return "images/HomeSeer/status/Cool.png";
            }
            else if (tmp.Contains("glass breakage"))
            {
                return "images/HomeSeer/status/Glass-Breakage.png";
            }

            return "images/HomeSeer/status/nostatus.gif";
        }
    }
}
