/*
 * Loads a table of notification types once, in the static constructor, from the embedded
 * notifications JSON, keyed by hex strings. Get, GetIdFromName and GetVariableNameFromEventId are
 * read-only lookups over that shared dictionary. If deserialization failed, the dictionary stays
 * null and each lookup returns its empty answer (null or 0) instead of throwing. The classes below
 * mirror the JSON shape: a type has named variables whose states are keyed by hex event IDs, plus
 * a separate events map.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace HSPI_ZWavePlus.ZWave {
    internal class NotificationTypes {

        private static Dictionary<string, NotificationType> _types;

        static NotificationTypes() {
            try {
                _types = JsonConvert.DeserializeObject<Dictionary<string, NotificationType>>(JsonResources.notifications);
            } catch (Exception ex) {
                Logger.LogError("Failed to deserialize notifications.json: " + ex.Message);
            }
        }
        
        public static NotificationType Get(int type) {
            // Keys are lower-case two-digit hex with a 0x prefix: type 7 becomes "0x07" and type
            // 26 becomes "0x1a"; a value over 255 yields more digits.
            string key = "0x" + type.ToString("x2");
            if (_types != null && _types.ContainsKey(key)) {
                return _types[key];
            }
            return null;
        }

        public static int GetIdFromName(string name) {
            // 0 is returned when no type has this name or the table failed to load, so 0 doubles
            // as the not-found value.
            int id = 0;
            if (_types != null) {
                foreach(var pair in _types) {
                    if (pair.Value.Name == name) {
                        // The key is parsed back from hex; Convert.ToInt32 with base 16 accepts
                        // the 0x prefix.
                        id = Convert.ToInt32(pair.Key, 16);
                        break;
                    }
                }
            }
            return id;
        }

        /// <summary>
        /// Returns the name of the parent variable where the specified event ID resides
        /// </summary>
        /// <param name="notificationName"></param>
        /// <param name="eventId"></param>
        /// <returns></returns>
        public static string GetVariableNameFromEventId(string notificationName, int eventId) {
            if (_types != null) {
                foreach (var notification in _types) {
                    // Every type with this name is searched, and the first variable whose states
                    // include the event ID wins.
                    if (notification.Value.Name == notificationName && notification.Value.Variables != null) {
                        foreach (var variable in notification.Value.Variables) {
                            if (variable.States != null) {
                                foreach (var state in variable.States) {
                                    // State keys are hex strings like the type keys, so event ID 3
                                    // matches a key of "0x03".
                                    int id = Convert.ToInt32(state.Key, 16);
                                    if (id == eventId) {
                                        return variable.Name;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return null;
        }
    }

    internal class NotificationType {
        [JsonProperty("name")]
        public string Name { get; internal set; }

        [JsonProperty("variables")]
        public List<NotificationVariable> Variables { get; internal set; }

        [JsonProperty("events")]
        public Dictionary<string, NotificationEvent> Events { get; internal set; }
    }

    internal class NotificationVariable {
        [JsonProperty("name")]
        public string Name { get; internal set; }

        [JsonProperty("states")]
        public Dictionary<string, NotificationVariableState> States { get; internal set; }
    }

    internal class NotificationVariableState {
        [JsonProperty("label")]
        public string Label { get; internal set; }
        
        [JsonProperty("description")]
        public string Description { get; internal set; }

        [JsonProperty("params")]
        public NotificationVariableStateParams Params { get; internal set; }
    }

    internal class NotificationVariableStateParams {
        [JsonProperty("type")]
        public string Type { get; internal set; }

        [JsonProperty("values")]
        public Dictionary<string, string> Values { get; internal set; }
    }

    internal class NotificationEvent {
        [JsonProperty("label")]
        public string Label { get; internal set; }

        [JsonProperty("description")]
        public string Description { get; internal set; }

        [JsonProperty("params")]
        public Dictionary<string, string> Params { get; internal set; }

        [JsonProperty("idleVariables")]
        public List<string> IdleVariables { get; internal set; }
    }
}
