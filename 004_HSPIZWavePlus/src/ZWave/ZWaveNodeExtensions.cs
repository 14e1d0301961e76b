/*
 * Extension methods over the driver's ZWaveNode, DeviceConfig and ValueID types. One group
 * identifies specific products by comparing manufacturerId, productId and productType. Another
 * derives names and a HomeSeer TypeInfo from node data. The last three send GetValueMetadata or
 * GetValue commands and block the calling thread on the result through WaitCmdAsync with a
 * timeout; they log any failure and return null. The product checks return false on a null node,
 * while GetFullName and GetShortName expect a non-null node.
 */
using System.Linq;
using HomeSeer.PluginSdk.Devices.Identification;
using Newtonsoft.Json.Linq;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.ZWave {
    internal static class ZWaveNodeExtensions {

	    /// <summary>
	    /// Returns whether node is an HSM200.
	    /// Checks for both the vendor's own ID and original Z-Wave Alliance ID
	    /// </summary>
	    public static bool IsHSM200(this ZWaveNode node) {
            if (node == null)
                return false;
            // Either of two manufacturer IDs is accepted with product ID 1; productType 4 is what
            // separates this check from IsHSM100, which uses type 2.
            if ((node.manufacturerId == 30 || node.manufacturerId == 12) &&
                node.productId == 1 &&
                node.productType == 4) {

                return true;
            }

            return false;
        }
        
        /// <summary>
	    /// Returns whether node is an HSM100.
	    /// Checks for both the vendor's own ID and original Z-Wave Alliance ID
	    /// </summary>
	    public static bool IsHSM100(this ZWaveNode node) {
            if (node == null)
                return false;
            if ((node.manufacturerId == 30 || node.manufacturerId == 12) &&
                node.productId == 1 &&
                node.productType == 2) {

                return true;
            }

            return false;
        }

        /// <summary>
        /// Exact match on all three IDs; unlike the two checks above, only one manufacturer ID is
        /// accepted.
        /// </summary>
        public static bool IsHSPS100(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        if (node.manufacturerId == 12 && node.productId == 2
	                                      && node.productType == 516) {
		        return true;
	        }
	        return false;
        }
        
        public static bool IsHSWS200(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        if (node.manufacturerId == 12 && node.productId == 12341
	                                      && node.productType == 17479) {
		        return true;
	        }
	        return false;
        }

        public static bool IsHSFC200(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        if (node.manufacturerId == 12 && node.productId == 1
	                                      && node.productType == 515) {
		        return true;
	        }
	        return false;
        }
        
        /// <summary>
        /// Checks if node is HSWD200 or HSWX300. Pre v1.1.0 HSWD200 has 12342 product ID. Pre v1.1.0 HSWX300 has 16438 product ID.
        /// It is possible to have a mis-configured device, usually one that was upgraded from v1.0,
        /// Node 32 is an HSWD200 with 16439 product ID
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        public static bool IsHSWD200orHSWX300(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        // Any of three product IDs under productType 17479 counts.
	        if (node.manufacturerId == 12 &&
	            (node.productId == 12342 || node.productId == 16438 || node.productId == 16439) &&
	            node.productType == 17479) {
		        return true;
	        }
	        // Master Lock
	        if (node.manufacturerId == 869 && node.productId == 0 && node.productType == 0) {
		        return true;
	        }
	        return false;
        }

        public static bool IsHSWX200(this ZWaveNode node) {
	        // True when any of the three checks matches, so this also holds for nodes that
	        // IsHSWS200 and IsHSFC200 recognize and for the manufacturer 869 case.
	        return IsHSWD200orHSWX300(node) || IsHSWS200(node) || IsHSFC200(node);
        }

        /// <summary>
        /// All Leviton switches should use device class from their config
        /// </summary>
        public static bool IsLevitonWallController(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        if (node.manufacturerId == 29) {
		        // Only the high byte of productType is compared: 0x1234 masks to 0x1200 and
		        // matches, while 0x1435 masks to 0x1400 and falls through to the command class
		        // check.
		        switch (node.productType & 0xFF00) {
			        case 0x700:
			        case 0x800:
			        case 0x900:
			        case 0xD00:
			        case 0x1100:
			        case 0x1200:
			        case 0x1300:
				        return true;
		        }

		        // A node of this manufacturer outside those ranges still counts if any endpoint
		        // supports the scene controller configuration command class.
		        if (node.SupportsCC(ECommandClass.SCENE_CONTROLLER_CONF))
			        return true;
	        }

	        return false;
        }

        public static bool IsCooperSceneController(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        // Manufacturer alone is not enough here; the scene controller configuration command
	        // class must also be present on some endpoint.
	        if (node.manufacturerId == 26 ||
	            node.manufacturerId == 121) {
		        if (node.SupportsCC(ECommandClass.SCENE_CONTROLLER_CONF))
			        return true;
	        }

	        return false;
        }

        /// <summary>
        /// RING does not have Multilevel Scene CC. Confirm other devices are this specific product
        /// </summary>
        public static bool IsRingKeypad(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        return node.manufacturerId == 838 &&
	               node.productId == 513 &&
	               node.productType == 257;
        }

        /// <summary>
        /// Aeon Labs Minimote has freq. listening enabled by default, which shows up as a battery device
        /// </summary>
        public static bool IsAeonMinimote(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        return node.manufacturerId == 134 &&
	               node.productId == 0x0003 &&
	               node.productType == 1;
        }

        /// <summary>
        /// Sorry for the strange formatting in this method
        /// Water sensors assert dry level, instead of flood level, when a report for 100 is sent
        /// </summary>
        public static bool IsFortrezzWaterSensorWWA01(this ZWaveNode node) {

	        if (node == null)
		        return false;

	        // Two product families match: ID 532 only with type 81, or IDs 534, 530 or 522 with
	        // type 19 or 83. Because && binds tighter than ||, the grouping follows the layout.
	        return
		        node.manufacturerId == 132
		        && (
			        node.productId == 532 && node.productType == 81
			        ||
			        (node.productId == 534 || node.productId == 530 || node.productId == 522)
			        && (node.productType == 19 || node.productType == 83)
		        );
        }

        public static bool IsFortrezzWaterSensorWWA02(this ZWaveNode node) {

	        if (node == null)
		        return false;

	        // Matches ID 266 with type 97, or ID 268 with type 35 or 99, all under manufacturer
	        // 132.
	        return
		        node.manufacturerId == 132
                && 
                (
                    node.productId == 266 && node.productType == 97
                    ||
                    node.productId == 268 && (node.productType == 35 || node.productType == 99)
                );
        }

        public static bool IsThermostat(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        // Thermostat (0x08) is compared against the generic device class key; a node without a device class
	        // returns false.
	        return node.deviceClass?.generic?.key == (int)EGenericDeviceClass.Thermostat;
        }

        public static bool SupportsCC(this ZWaveNode node, ECommandClass commandClass) {
	        // A node with no endpoints list never supports any class; a null endpoint or null
	        // command class list is skipped rather than failing.
	        if (node?.endpoints == null)
		        return false;
	        foreach (var endpoint in node.endpoints) {
		        // The enum value is narrowed to a byte before it is compared with each command
		        // class id; supportsClass is null when the endpoint has no list.
		        bool? supportsClass = endpoint?.commandClasses?.Any(cc => cc.id == ((byte) commandClass));
		        if (supportsClass == true)
			        return true;
	        }

	        return false;
        }

        public static string GetName(this DeviceConfig deviceConfig) {
	        // Returns "manufacturer label" when both are present and the label alone when only the
	        // label is. It returns null whenever the label is missing or empty, even if a
	        // manufacturer is known, and also for a null config.
	        if (!string.IsNullOrEmpty(deviceConfig?.label)) {
		        if (!string.IsNullOrEmpty(deviceConfig?.manufacturer)) {
			        return deviceConfig?.manufacturer + " " + deviceConfig?.label;
		        }

		        return deviceConfig.label;
	        }

	        return null;
        }
        
        public static string GetFullName(this ZWaveNode node) {
	        // The location prefix uses a single space: location "Kitchen" and short name "Node 5"
	        // give "Kitchen Node 5".
	        string name = GetShortName(node);
	        // Add location to name, if exists
	        if (!string.IsNullOrEmpty(node.location)) {
		        return node.location + " " + name;
	        }
	        return name;
        }

        /// <summary>
        /// Fallback order: the node's own name (except "EZM" on a node IsHSM200 matches), then the
        /// device config name, then "PS100" for IsHSPS100 nodes, then "Node {id}". Each path
        /// returns a non-null string.
        /// </summary>
        public static string GetShortName(this ZWaveNode node) {
	        // Apparently some devices have empty name strings, not null but empty...
	        if (!string.IsNullOrEmpty(node.name)) {
		        // Sometimes hubs have default name "EZM"
		        if (!node.IsHSM200() || node.name != "EZM")
			        return node.name ?? "";
	        }

	        // Couldn't find the node's name, check device config for a name
	        string dbName = GetName(node.deviceConfig);
	        if (!string.IsNullOrEmpty(dbName)) {
		        return dbName;
	        }
	        // Look at other cues to determine if the node's name could be found
	        if (node.IsHSPS100())
		        return "PS100";
	        // Return a very dull name
	        return $"Node {node.id}";
        }

        /// <summary>
        /// Returns whether the device has the Frequent Listening function enabled
        /// </summary>
        public static bool IsFrequentListening(this ZWaveNode node) {
	        if (node == null)
		        return false;
	        // Defaults to false, which is also the result when the property is null or of any
	        // other type.
	        bool isFreqListening = false;
	        // Certified devices use bool, while non-certified use a string
	        if (node.isFrequentListening is bool) {
		        isFreqListening = (bool) node.isFrequentListening;
	        } else if (node.isFrequentListening is string) {
		        // For a string value, any non-empty text counts as enabled, whatever it says, so
		        // "false" would still yield true.
		        isFreqListening = !string.IsNullOrEmpty((string) node.isFrequentListening);
	        }
	        return isFreqListening;
        }

        /// <summary>
        /// Returns device type information from generic device class
        /// </summary>
        public static TypeInfo GetNodeType(this ZWaveNode node) {
	        // Only Type, SubTypeDescription and Summary vary by class; SubType stays 0 in every
	        // case.
	        var tInfo = new TypeInfo();
            tInfo.ApiType = EApiType.Plugin;
	        var t = EDeviceType.Unknown;
	        int st = 0;
	        string stDesc = "";
	        if (node != null) {
		        // A missing device class is treated as key 0, and the key is cast through byte, so
		        // only its low 8 bits select a case. Any key with no matching case leaves the type
		        // Unknown and the description empty.
		        switch ((EGenericDeviceClass) (byte) (node.deviceClass?.generic?.key ?? 0)) {
			        case EGenericDeviceClass.RemoteController:
				        stDesc = "Remote Controller";
				        t = EDeviceType.RemoteControl;
				        break;
			        // Several classes set only a description and keep EDeviceType.Unknown, as
			        // here.
			        case EGenericDeviceClass.StaticController:
				        stDesc = "Static Controller";
				        break;
			        case EGenericDeviceClass.AVControlPoint:
				        stDesc = "A/V Controller";
				        t = EDeviceType.AVControl;
				        break;
			        case EGenericDeviceClass.Display:
				        stDesc = "Display Device";
				        break;
			        case EGenericDeviceClass.NetworkExtender:
				        stDesc = "Network Extender";
				        break;
			        case EGenericDeviceClass.Appliance:
				        stDesc = "Appliance";
				        break;
			        case EGenericDeviceClass.NotificationSensor:
				        stDesc = "Notification Sensor";
				        break;
			        case EGenericDeviceClass.Thermostat:
				        stDesc = "Thermostat";
				        t = EDeviceType.Heating;
				        break;
			        case EGenericDeviceClass.WindowCovering:
				        stDesc = "Window Covering";
				        t = EDeviceType.Drape;
				        break;
			        case EGenericDeviceClass.RepeaterSlave:
				        stDesc = "Repeater Slave";
				        break;
			        case EGenericDeviceClass.BinarySwitch:
				        stDesc = "Switch";
				        t = EDeviceType.Switch;
				        break;
			        case EGenericDeviceClass.MultilevelSwitch:
				        stDesc = "Switch Multilevel";
				        t = EDeviceType.Switch;
				        break;
			        case EGenericDeviceClass.RemoteSwitch:
				        stDesc = "Remote Switch";
				        t = EDeviceType.Switch;
				        break;
			        case EGenericDeviceClass.ToggleSwitch:
				        stDesc = "Toggle Switch";
				        t = EDeviceType.Switch;
				        break;
			        case EGenericDeviceClass.ZIPNode:
				        stDesc = "Z/IP Node";
				        break;
			        case EGenericDeviceClass.Ventilation:
				        stDesc = "Ventilation Device";
				        break;
			        case EGenericDeviceClass.SecurityPanel:
				        stDesc = "Security Panel";
				        break;
			        case EGenericDeviceClass.WallController:
				        stDesc = "Wall Controller";
				        break;
			        case EGenericDeviceClass.BinarySensor:
				        stDesc = "On/Off Sensor";
				        break;
			        case EGenericDeviceClass.MultilevelSensor:
				        stDesc = "Multilevel Sensor";
				        break;
			        case EGenericDeviceClass.PulseMeter:
				        stDesc = "Pulse Meter";
				        break;
			        case EGenericDeviceClass.Meter:
				        stDesc = "Meter";
				        break;
			        case EGenericDeviceClass.EntryControl:
				        stDesc = "Entry Control";
				        t = EDeviceType.EntryControl;
				        break;
			        case EGenericDeviceClass.SemiInteroperable:
				        stDesc = "Semi-Interoperable Device";
				        break;
			        case EGenericDeviceClass.AlarmSensor:
				        stDesc = "Sensor Alarm";
				        break;
			        case EGenericDeviceClass.NonInteroperable:
				        stDesc = "Non-Interoperable Device";
				        break;
		        }
	        }

	        // Summary repeats the subtype description, so both are empty for unmatched classes.
	        tInfo.Type = (int) t;
	        tInfo.SubType = st;
	        tInfo.SubTypeDescription = stDesc;
            tInfo.Summary = stDesc;
	        return tInfo;
        }

        public static string ToMyString(this ValueID vid) {
	        // Each part prefers the readable name and falls back to the raw value. The PropertyKey
	        // part is added only when a key is set, so a keyless value ends at the Property part.
	        string ret = "CC=" + (string.IsNullOrEmpty(vid.commandClassName) ? vid.commandClass.ToString() : vid.commandClassName);
	        ret += $", EP={vid.endpoint}";
	        ret += ", Property=" + (string.IsNullOrEmpty(vid.propertyName) ? vid.property.ToString() : vid.propertyName);
	        if (vid.propertyKey != null)
		        ret += ", PropertyKey=" + (string.IsNullOrEmpty(vid.propertyKeyName) ? vid.propertyKey.ToString() : vid.propertyKeyName);
	        return ret;
        }

        public static ValueMetadata GetValueMetadataFromCache(this ZWaveNode node, ValueID vid, int timeoutSecs = 20) {
	        ValueMetadata ret = null;
	        try {
		        Logger.LogDebug($"Sending Get Value Metadata command for node {node.id}, {vid.ToMyString()}");
		        // Task.Run moves the await onto a thread-pool thread, and GetAwaiter().GetResult()
		        // blocks this caller until it finishes. A timeoutSecs of 0 waits without limit,
		        // since WaitCmdAsync treats a zero span that way.
		        ZWaveJsCmdResult res = System.Threading.Tasks.Task.Run(async () => await Util.TaskUtils.WaitCmdAsync(node.GetValueMetadata(vid), System.TimeSpan.FromSeconds(timeoutSecs))).GetAwaiter().GetResult();
		        if (res.Success) {
			        // A payload of any other type also gives null, the same as a failure.
			        ret = res.ResultPayload as ValueMetadata;
		        } else {
			        Logger.LogWarning($"Failed to get value metadata for node {node.id}, {vid.ToMyString()}: {res.Message}");
		        }
	        } catch (System.Exception ex) {
		        // Exceptions, such as a faulted command task, are logged and swallowed, so null is
		        // the only failure signal.
		        Logger.LogError(ex.Message);
		        Logger.LogDebug(ex.ToString());
	        }
	        return ret;
        }

        /// <summary>
        /// Attempts to get last known value from node
        /// </summary>
        /// <typeparam name="T">The type of value that's expected in return</typeparam>
        /// <param name="node"></param>
        /// <param name="vid"></param>
        /// <param name="timeoutSecs">Seconds before timing out the command</param>
        /// <returns></returns>
        public static T? GetValueFromCache<T>(this ZWaveNode node, ValueID vid, int timeoutSecs = 20) where T : struct {
	        T? ret = null;
	        try {
		        Logger.LogDebug($"Sending Get Value command for node {node.id}, {vid.ToMyString()}");
		        ZWaveJsCmdResult res = System.Threading.Tasks.Task.Run(async () => await Util.TaskUtils.WaitCmdAsync(node.GetValue(vid), System.TimeSpan.FromSeconds(timeoutSecs))).GetAwaiter().GetResult();
		        if (res.Success) {
			        // The payload is expected as a JSON object with a "value" field. A missing
			        // field leaves null, and a value that cannot convert to T throws inside the
			        // try and also ends as null.
			        var resVal = res.ResultPayload as JObject;
			        if (resVal != null && resVal.ContainsKey("value")) {
				        ret = resVal["value"].ToObject<T>();
			        }
		        } else {
			        Logger.LogWarning($"Failed to get value for node {node.id}, {vid.ToMyString()}: {res.Message}");
		        }
	        } catch (System.Exception ex) {
		        Logger.LogError(ex.Message);
		        Logger.LogDebug(ex.ToString());
	        }
	        return ret;
        }

        /// <summary>
        /// Same flow as GetValueFromCache for reference types, returning a null reference instead
        /// of an empty nullable struct on any failure.
        /// </summary>
        public static T GetValueFromCache2<T>(this ZWaveNode node, ValueID vid, int timeoutSecs = 20) where T : class {
	        T ret = null;
	        try {
		        Logger.LogDebug($"Sending Get Value command for node {node.id}, {vid.ToMyString()}");
		        ZWaveJsCmdResult res = System.Threading.Tasks.Task.Run(async () => await Util.TaskUtils.WaitCmdAsync(node.GetValue(vid), System.TimeSpan.FromSeconds(timeoutSecs))).GetAwaiter().GetResult();
		        if (res.Success) {
			        var resVal = res.ResultPayload as JObject;
			        if (resVal != null && resVal.ContainsKey("value")) {
				        // A JSON null value converts to a null reference here.
				        ret = resVal["value"].ToObject<T>();
			        }
		        } else {
			        Logger.LogWarning($"Failed to get value for node {node.id}, {vid.ToMyString()}: {res.Message}");
		        }
	        } catch (System.Exception ex) {
		        Logger.LogError(ex.Message);
		        Logger.LogDebug(ex.ToString());
	        }
	        return ret;
        }
    }
}
