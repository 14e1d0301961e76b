/*
 * Defines a HomeSeer event action that has the user pick a Z-Wave network and then an action kind.
 * The kinds are: poll a node or feature, set a configuration parameter, set or remove a user code,
 * or drive the RGB LEDs of switch devices. The action runs by queuing an event action object on
 * the matching network controller. OnInstantiateAction rebuilds the configuration page step by
 * step, and each view is added only once the selection before it can be read back from ConfigPage.
 * The GetSelected... readers read straight from ConfigPage and return -1, -2 or null when a view
 * is missing or empty, and IsFullyConfigured, GetPrettyString, OnRunAction and
 * ReferencesDeviceOrFeature all build on them. SetViewValueFromValuePairs restores saved values
 * into freshly built views, matching by option key or by index depending on each list's
 * UseOptionKeyAsSelectionValue flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Events;
using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.Events
    {
    /// <summary>
    /// Each instance owns one ConfigPage whose view ids are prefixed with PageId, so views of
    /// different instances get distinct ids as long as their PageId values differ.
    /// </summary>
    public class ZWavePlusActionType : AbstractActionType2
        {
        /// <summary>
        /// Resolved once when the type is first used and shared by every instance; all network,
        /// device mapping and run-time lookups in this class go through it.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();

        /// <summary>
        /// The HomeSeer controller taken from _controller at the same time; EventName uses it to
        /// look up the event's name.
        /// </summary>
        private static IHsController _hs = _controller.HS;

        /// <summary>
        /// Returned by GetName and used as the title of the config page created in
        /// OnInstantiateAction.
        /// </summary>
        private const string ActionName = "Z-Wave Plus Actions";

        private const string NetworkSelectListName = "Z-Wave network";
        private const string ActionTypeSelectListName = "Z-Wave Plus Action";

        /// <summary>
        /// Labels shown next to the views; the matching ids are the PageId-based properties further
        /// down.
        /// </summary>
        private const string ConfigDeviceSelectListName = "Device";
        private const string ConfigParameterSelectListName = "Parameter number";
        private const string ConfigParameterSizeSelectListName = "Value size";
        private const string ConfigParameterValueViewName = "Value";

        private const string NodeSelectListName = "Node";

        private const string UserCodeDeviceSelectListName = "User code device";
        private const string UserCodeSelectListName = "User number";
        private const string UserCodeInputName = "User Code";
        private const string UserCodeAliasInputName = "Alias";

        /// <summary>
        /// The HSWX200 device list uses the same label as the configuration device list; the two
        /// are told apart by their ids, not their labels.
        /// </summary>
        private const string Hswx200DeviceSelectListName = "Device";
        private const string Hswx200ActionSelectListName = "Action type";
        private const string Hswx200LedColorSelectListName = "LED color";
        private const string Hswx200LedNumberSelectListName = "LED number";
        private const string Hswx200LedBlinkToggleName = "Blink LED";
        private const string Hswx200ModeSelectListName = "Operation mode";

        /// <summary>
        /// Returned by every pretty-string helper when any required selection is still missing.
        /// </summary>
        private const string PrettyStringNotConfigured = "This action is not yet fully configured.";

        /// <summary>
        /// Every view id is PageId plus a fixed suffix. These ids are the keys looked up both in
        /// viewIdValuePairs and in ConfigPage, so changing a suffix means values keyed by the old
        /// id no longer match any view.
        /// </summary>
        private string NetworkSelectListId => PageId + "-network-sl";
        private string ActionTypeSelectListId => PageId + "-actiontype-sl";
        /// <summary>
        /// Used by every label built in GetNewErrorLabel and by the no-network label in
        /// OnInstantiateAction.
        /// </summary>
        private string ErrorLabelId => PageId + "-error-lbl";

        /// <summary>
        /// Ids of the four views that appear one after another for the set-configuration action:
        /// device, parameter number, value size, value.
        /// </summary>
        private string ConfigDeviceSelectListId => PageId + "-config-device-sl";
        private string ConfigParameterSelectListId => PageId + "-config-param-sl";
        private string ConfigParameterSizeSelectListId => PageId + "-config-param-size-sl";
        private string ConfigParameterValueInputId => PageId + "-config-param-value-input";

        /// <summary>
        /// Id of the single device-or-feature list used by the poll action.
        /// </summary>
        private string NodeSelectListId => PageId + "-node-sl";

        /// <summary>
        /// Ids for the user code flow: device list, user slot list, code input and alias input.
        /// </summary>
        private string UserCodeNodeSelectListId => PageId + "-usercode-node-sl";
        private string UserCodeNumberSelectListId => PageId + "-usercode-number-sl";
        private string UserCodeInputId => PageId + "-usercode-input";
        private string UserCodeAliasInputId => PageId + "-usercode-alias";

        /// <summary>
        /// Ids for the HSWX200 flow; the blink id belongs to a ToggleView, the rest to select
        /// lists.
        /// </summary>
        private string Hswx200DeviceSelectListId => PageId + "-hswx200-device-sl";
        private string Hswx200ActionSelectListId => PageId + "-hswx200-action-sl";
        private string Hswx200LedColorSelectListId => PageId + "-hswx200-color-sl";
        private string Hswx200LedNumberSelectListId => PageId + "-hswx200-number-sl";
        private string Hswx200LedBlinkToggleId => PageId + "-hswx200-blink-cb";
        private string Hswx200ModeSelectListId => PageId + "-hswx200-mode-sl";

        /// <summary>
        /// Keys are the byte sizes read back by GetSelectedConfigParameterSize, and "0" asks for
        /// the smallest size that fits. A new dictionary is built on each read, and its Keys and
        /// Values lists are taken from the same instance so they stay paired in the size select
        /// list.
        /// </summary>
        private Dictionary<string, string> ConfigParameterSizeOptions
            {
            get
                {
                return new Dictionary<string, string>
                    {
                        {"1", "1 Byte"},
                        {"2", "2 Bytes"},
                        {"4", "4 Bytes"},
                        {"0", "Auto (Minimum Needed)"},
                    };
                }
            }

        /// <summary>
        /// Plain index list: the selected index is compared directly with the
        /// Constants.eAction_HSWX200 values SetHvacIndicatorColor, LedStatusModeConfig and
        /// HvacStatusModeConfig, so the order here must stay in step with those enum values.
        /// </summary>
        private List<string> Hswx200ActionOptions
            {
            get
                {
                return new List<string>
                    {
                        "Set Normal Mode LED Color",
                        "Set Status Mode LED Color",
                        "Set Device LED Mode"
                    };
                }
            }

        /// <summary>
        /// Colors for the normal-mode action, picked by index; index 0 is White here, unlike in the
        /// status list.
        /// </summary>
        private List<string> Hswx200NormalColorOptions
            {
            get
                {
                return new List<string>
                    {
                        "White",
                        "Red",
                        "Green",
                        "Blue",
                        "Magenta",
                        "Yellow",
                        "Cyan"
                    };
                }
            }

        /// <summary>
        /// Colors for the status-mode action, picked by index. Index 0 is Off, which
        /// GetHswx200LedBlinkToggle and GetSelectedHswx200BlinkState treat specially: no blink
        /// toggle is offered and the blink state reads as 0.
        /// </summary>
        private List<string> Hswx200StatusColorOptions
            {
            get
                {
                return new List<string>
                    {
                        "Off",
                        "Red",
                        "Green",
                        "Blue",
                        "Magenta",
                        "Yellow",
                        "Cyan",
                        "White"
                    };
                }
            }

        /// <summary>
        /// Indexes 0 and 1 are the mode values returned by GetSelectedHswx200Mode and passed as
        /// Mode in OnRunAction.
        /// </summary>
        private List<string> Hswx200ModeOptions
            {
            get
                {
                return new List<string>
                    {
                        "Normal",
                        "Status"
                    };
                }
            }

        /// <summary>
        /// Looked up through HomeSeer on each read, using the event reference held by the base
        /// class.
        /// </summary>
        protected string EventName => _hs.GetEventNameByRef(EventRef);

        /// <summary>
        /// Both data-carrying constructors hand the saved bytes to the base class and then call
        /// FixSelectListViews, so any ConfigPage present after base construction gets its keyed
        /// select lists flagged again before values are read from it.
        /// </summary>
        public ZWavePlusActionType(int id, int subTypeNumber, int eventRef, byte[] dataIn,
            ActionTypeCollection.IActionTypeListener listener) : base(id, subTypeNumber, eventRef, dataIn, listener)
            {
            FixSelectListViews();
            }

        public ZWavePlusActionType(int id, int eventRef, byte[] dataIn,
            ActionTypeCollection.IActionTypeListener listener, bool logDebug = false)
            : base(id, eventRef, dataIn, listener, logDebug)
            {
            FixSelectListViews();
            }

        /// <summary>
        /// Calls the base class's parameterless constructor implicitly and skips
        /// FixSelectListViews.
        /// </summary>
        public ZWavePlusActionType()
            {
            }

        protected override string GetName()
            {
            return ActionName;
            }

        /// <summary>
        /// Rebuilds the whole page from viewIdValuePairs. Order matters here: each view is added to
        /// ConfigPage before the getter that reads its selection, because the getters look only at
        /// ConfigPage, never at viewIdValuePairs.
        /// </summary>
        protected override void OnInstantiateAction(Dictionary<string, string> viewIdValuePairs)
            {
            // Replaces any previous page, so views from an earlier action type or device choice
            // are gone unless they are rebuilt below.
            ConfigPage = PageFactory.CreateEventActionPage(PageId, ActionName).Page;

            // Null means no enabled network controller reports a Home ID, which leads to the error
            // label in the else branch.
            SelectListView networkSelectList = GetNetworkSelectList(viewIdValuePairs);
            if (networkSelectList != null)
                {
                ConfigPage.AddView(networkSelectList);

                // The action type list is offered only once a network is selected, either from
                // saved values or by the single-network auto-selection in GetNetworkSelectList.
                if (!string.IsNullOrEmpty(GetSelectedNetworkHomeId()))
                    {
                    AbstractView actionTypeSelectList = GetActionTypeSelectList(viewIdValuePairs);
                    ConfigPage.AddView(actionTypeSelectList);
                    // The stored key is the enum's integer written as a string, and Enum.TryParse
                    // accepts such numeric strings. If parsing fails, no further views are added.
                    if (Enum.TryParse(GetSelectedActionType(), out EEventActionType action))
                        ContinueConfigForActionType(action, viewIdValuePairs);
                    }
                }
            else
                ConfigPage.AddView(new LabelView(ErrorLabelId, "There are no valid Z-Wave network in the system"));
            }

        /// <summary>
        /// Walks the same chain of readers used to build the page. A negative marker, null or empty
        /// text for any required selection means not configured. Action types with no case here
        /// count as configured once a network and a type are chosen.
        /// </summary>
        public override bool IsFullyConfigured()
            {
            if (GetSelectedNetworkHomeId() == null || GetSelectedActionType() == null)
                return false;

            // The type string comes from GetSelectedActionType, whose keys are enum integers, so
            // the parse yields the selected enum value.
            Enum.TryParse(GetSelectedActionType(), out EEventActionType actionType);
            switch (actionType)
                {
                case EEventActionType.ZW_HSWX200_Actions:
                    // Ref 0 is the "All" entry of the device list and passes this check.
                    if (GetSelectedHswx200DeviceRef() < 0)
                        return false;
                    switch (GetSelectedHswx200Action())
                        {
                        // Normal-mode color needs only a color; no LED number or blink state is
                        // asked for on this path.
                        case (int)Constants.eAction_HSWX200.SetHvacIndicatorColor:
                            if (GetSelectedHswx200Color() < 0)
                                return false;
                            break;
                        case (int)Constants.eAction_HSWX200.LedStatusModeConfig:
                            // Only -1 (list shown but nothing selected) blocks here. The value -2,
                            // returned when no LED list exists for the device, is accepted, and
                            // the action then carries -2 as its LED number.
                            if (GetSelectedHswx200LedNumber() == -1)
                                return false;
                            if (GetSelectedHswx200Color() < 0)
                                return false;
                            // GetSelectedHswx200BlinkState returns 0 without a toggle when the Off
                            // color is chosen, so that case counts as complete.
                            if (GetSelectedHswx200BlinkState() == -1)
                                return false;
                            break;
                        case (int)Constants.eAction_HSWX200.HvacStatusModeConfig:
                            if (GetSelectedHswx200Mode() < 0)
                                return false;
                            break;
                        default:
                            return false;
                        }
                    break;

                case EEventActionType.ZW_PollNode:
                    if (GetSelectedPollNodeRef() < 0)
                        return false;
                    break;

                // All four config views must be readable and the value text non-empty; the value's
                // range was checked earlier in OnConfigItemUpdate.
                case EEventActionType.ZW_Set_Configuration:
                    if (GetSelectedConfigDeviceRef() < 0)
                        return false;
                    if (GetSelectedConfigParameterNum() < 0)
                        return false;
                    if (GetSelectedConfigParameterSize() < 0)
                        return false;
                    if (string.IsNullOrEmpty(GetConfigParameterValue()))
                        return false;
                    break;

                case EEventActionType.ZW_Set_User_Code:
                case EEventActionType.ZW_Remove_User_Code:
                    if (GetSelectedUserCodeDeviceRef() < 0)
                        return false;
                    if (GetSelectedUserCode() < 0)
                        return false;
                    // A user code is required only for setting; removing needs just the device and
                    // the user slot.
                    if (actionType == EEventActionType.ZW_Set_User_Code && GetUserCode() == null)
                        return false;
                    break;
                }

            return true;
            }

        /// <summary>
        /// Returning false rejects the changed value. Only the configuration value input and the
        /// user code input are checked; any other view change is accepted.
        /// </summary>
        protected override bool OnConfigItemUpdate(AbstractView configViewChange)
            {
            if (configViewChange.Id == ConfigParameterValueInputId)
                {
                string paramText = configViewChange.GetStringValue();
                // Empty text counts as 0, which passes every size range below.
                long v = string.IsNullOrEmpty(paramText) ? 0 : Convert.ToInt64(paramText);
                // The range follows the size already selected on the page and allows both signed
                // and unsigned readings of the byte count. For 2 bytes, -5 and 65000 pass while
                // 70000 fails. Size 0 (auto) and -1 (not selected) fall through with no range
                // check.
                switch (GetSelectedConfigParameterSize())
                    {
                    case 1:
                        if (v < -128 || v > 255)
                            return false;
                        break;
                    case 2:
                        if (v < -32768 || v > 65535)
                            return false;
                        break;
                    case 4:
                        // OnRunAction sends a value above the Int32 maximum as the same 4 bytes in
                        // Int32 form.
                        if (v < -2147483648 || v > 4294967295)
                            return false;
                        break;
                    }
                }
            else if (configViewChange.Id == UserCodeInputId)
                {
                string userCode = configViewChange.GetStringValue();
                if (string.IsNullOrWhiteSpace(userCode))
                    return false;
                // Codes must be at least 4 characters, so "123" is rejected.
                if (userCode.Length <= 3)
                    return false;

                // The ASCII round trip turns any non-ASCII character into '?', which then fails
                // the digit test below.
                byte[] bytes = System.Text.Encoding.ASCII.GetBytes(userCode);
                var chars = System.Text.Encoding.ASCII.GetChars(bytes);
                if (chars != null && chars.Length <= 3)
                    return false;

                // Each character must be '0' through '9' (codes 48 to 57): "1234" passes, "12a4"
                // fails at 'a'.
                for (int i = 0; i <= chars.Length - 1; i++)
                    {
                    int value = chars[i];
                    if (value < 48 || value > 57)
                        return false;
                    }
                }

            return true;
            }

        /// <summary>
        /// Picks a helper by the selected action type; each helper falls back to
        /// PrettyStringNotConfigured when its own selections are incomplete.
        /// </summary>
        public override string GetPrettyString()
            {
            if (GetSelectedActionType() == null)
                return PrettyStringNotConfigured;

            Enum.TryParse(GetSelectedActionType(), out EEventActionType actionType);
            switch (actionType)
                {
                case EEventActionType.ZW_PollNode:
                    return GetPrettyStringPollNode();

                case EEventActionType.ZW_Set_Configuration:
                    return GetPrettyStringConfigParam();

                case EEventActionType.ZW_Set_User_Code:
                    return GetPrettyStringSetUserCode();

                case EEventActionType.ZW_Remove_User_Code:
                    return GetPrettyStringRemoveUserCode();

                case EEventActionType.ZW_HSWX200_Actions:
                    return GetPrettyStringHswx200();

                // Meter reset, meter rate and any other unlisted type are described as
                // unsupported; OnRunAction queues nothing for them either.
                case EEventActionType.ZW_Reset_Meter:
                case EEventActionType.ZW_Set_Meter_Rate:
                default:
                    return "This action type is no longer supported";
                }
            }

        /// <summary>
        /// Builds one event action object for the selected type from the current page selections,
        /// then hands it to the network controller whose Home ID was selected. The result is
        /// whatever QueueEventAction returns; every other path returns false.
        /// </summary>
        public override bool OnRunAction()
            {
            if (GetSelectedActionType() == null)
                return false;

            Enum.TryParse(GetSelectedActionType(), out EEventActionType actionType);
            try
                {
                EventActionBase eventAction = null;

                switch (actionType)
                    {
                    case EEventActionType.ZW_PollNode:
                        eventAction = new EventActionPollNode
                            {
                            HomeId = GetSelectedNetworkHomeId(),
                            DevOrFeatRef = GetSelectedPollNodeRef()
                            };
                        break;

                    case EEventActionType.ZW_Set_Configuration:
                        // Convert.ToInt64 throws on non-numeric text; the catch below logs it and
                        // the method returns false.
                        long configValue = Convert.ToInt64(GetConfigParameterValue());
                        eventAction = new EventActionSetConfiguration
                            {
                            HomeId = GetSelectedNetworkHomeId(),
                            DevOrFeatRef = GetSelectedConfigDeviceRef(),
                            Parameter = GetSelectedConfigParameterNum(),
                            Size = GetSelectedConfigParameterSize(),
                            Value = configValue > int.MaxValue ? unchecked((int)Convert.ToUInt32(configValue)) : Convert.ToInt32(configValue)
                            };
                        break;

                    case EEventActionType.ZW_HSWX200_Actions:
                        // Every HSWX200 field is filled whatever action was chosen; fields the
                        // chosen action does not use carry the readers' -1 or -2 markers.
                        eventAction = new EventActionHSWX200Action
                            {
                            HomeId = GetSelectedNetworkHomeId(),
                            DevOrFeatRef = GetSelectedHswx200DeviceRef(),
                            HSWX200ActionType = GetSelectedHswx200Action(),
                            LedNumber = GetSelectedHswx200LedNumber(),
                            Color = GetSelectedHswx200Color(),
                            BlinkState = GetSelectedHswx200BlinkState(),
                            Mode = GetSelectedHswx200Mode()
                            };
                        break;

                    case EEventActionType.ZW_Set_User_Code:
                        eventAction = new EventActionSetUserCode
                            {
                            HomeId = GetSelectedNetworkHomeId(),
                            DevOrFeatRef = GetSelectedUserCodeDeviceRef(),
                            UserId = GetSelectedUserCode(),
                            UserCode = GetUserCode(),
                            Alias = GetSelectedUserCodeAlias()
                            };
                        break;

                    case EEventActionType.ZW_Remove_User_Code:
                        eventAction = new EventActionRemoveUserCode
                            {
                            HomeId = GetSelectedNetworkHomeId(),
                            DevOrFeatRef = GetSelectedUserCodeDeviceRef(),
                            UserId = GetSelectedUserCode()
                            };
                        break;
                    // Leaves eventAction null, so nothing is queued and false is returned.
                    case EEventActionType.ZW_Reset_Meter:
                    case EEventActionType.ZW_Set_Meter_Rate:
                        break;
                    }

                if (eventAction != null)
                    {
                    // Set after the switch so every action type gets its ids in one place.
                    eventAction.ActionId = Id;
                    eventAction.EventRef = EventRef;
                    // Looked up by the Home ID stored on the action, which came from the network
                    // list's option key.
                    NetworkController networkController = _controller.GetNetworkControllerByHomeId(eventAction.HomeId);
                    if (networkController != null)
                        return networkController.QueueEventAction(eventAction);
                    Logger.LogError(
                        $"Cannot run action {Id} for event {eventAction.EventName}, unknown Home ID = {eventAction.HomeId}");
                    }
                }
            catch (Exception ex)
                {
                Logger.LogError($"Error running event action {EventRef}-{Id}: {ex.Message}");
                }

            return false;
            }

        /// <summary>
        /// True only when the single device or feature ref used by the selected action type equals
        /// devOrFeatRef. The HSWX200 "All" choice stores ref 0, so it matches only a query for 0;
        /// types with no case keep -1.
        /// </summary>
        public override bool ReferencesDeviceOrFeature(int devOrFeatRef)
            {
            if (GetSelectedActionType() == null)
                return false;

            Enum.TryParse(GetSelectedActionType(), out EEventActionType actionType);
            var selectedDevOrFeatRef = -1;

            switch (actionType)
                {
                case EEventActionType.ZW_HSWX200_Actions:
                    selectedDevOrFeatRef = GetSelectedHswx200DeviceRef();
                    break;
                case EEventActionType.ZW_PollNode:
                    selectedDevOrFeatRef = GetSelectedPollNodeRef();
                    break;
                case EEventActionType.ZW_Set_Configuration:
                    selectedDevOrFeatRef = GetSelectedConfigDeviceRef();
                    break;
                case EEventActionType.ZW_Set_User_Code:
                case EEventActionType.ZW_Remove_User_Code:
                    selectedDevOrFeatRef = GetSelectedUserCodeDeviceRef();
                    break;
                }

            return selectedDevOrFeatRef == devOrFeatRef;
            }

        /// <summary>
        /// Logs the error with the event, action, network and type context and returns a label
        /// carrying the shared error id.
        /// </summary>
        private LabelView GetNewErrorLabel(string errorText)
            {
            string actionType = GetSelectedActionType();
            // The type is stored as the enum integer string; for positive values it is swapped for
            // the enum name, so the log shows a name such as ZW_PollNode instead of a number.
            if (actionType != null && Convert.ToInt32(actionType) > 0)
                actionType = Enum.GetName(typeof(EEventActionType), Convert.ToInt32(actionType));

            Logger.LogDebug(
                $"Event: {EventRef} Action: {Id} HomeId: {GetSelectedNetworkHomeId()} Type: {actionType}  Error: {errorText}");
            return new LabelView(ErrorLabelId, errorText);
            }

        /// <summary>
        /// Display text for each action type; types without a case show their enum name.
        /// </summary>
        private string GetActionTypeString(EEventActionType actionType)
            {
            switch (actionType)
                {
                case EEventActionType.ZW_All_Off:
                    return "Send All Lights Off";
                case EEventActionType.ZW_All_On:
                    return "Send All Lights On";
                case EEventActionType.ZW_LED_Off:
                    return "Turn OFF an Indicator";
                case EEventActionType.ZW_LED_On:
                    return "Turn ON an Indicator";
                case EEventActionType.ZW_Panic_Mode_Off:
                    return "Turn OFF Cooper-Wiring's Panic Mode";
                case EEventActionType.ZW_Panic_Mode_On:
                    return "Turn ON Cooper-Wiring's Panic Mode";
                case EEventActionType.ZW_PollNode:
                    return "Poll A Node for Status";
                case EEventActionType.ZW_Suspend_Polling:
                    return "Suspend Automatic Polling";
                case EEventActionType.ZW_Resume_Polling:
                    return "Resume Automatic Polling";
                case EEventActionType.ZW_Protection:
                    return "Change A Device's Protection Mode";
                case EEventActionType.ZW_Reset_Meter:
                    return "Reset Meter Accumulations";
                case EEventActionType.ZW_Set_Meter_Rate:
                    return "Set the Meter Rate on a Meter Device";
                case EEventActionType.ZW_Scene_Off:
                    return "Deactivate a Scene";
                case EEventActionType.ZW_Scene_On:
                    return "Activate a Scene";
                case EEventActionType.ZW_Send_Infrared:
                    return "Send a Simple AV IR Command";
                case EEventActionType.ZW_Set_User_Code:
                    return "Set a Security User Code";
                case EEventActionType.ZW_Set_Configuration:
                    return "Set a Configuration Parameter Value";
                case EEventActionType.ZW_Remove_User_Code:
                    return "Remove a Security User Code";
                case EEventActionType.ZW_HSWX200_Actions:
                    return "Set HomeSeer Switch RGB LEDs";
                default:
                    return actionType.ToString();
                }
            }

        /// <summary>
        /// Adds the views for the chosen type. Each Continue... helper adds its views in order and
        /// stops at the first step without a selection.
        /// </summary>
        private void ContinueConfigForActionType(EEventActionType selectedActionType, Dictionary<string, string> viewIdValuePairs)
            {
            switch (selectedActionType)
                {
                case EEventActionType.ZW_HSWX200_Actions:
                    ContinueConfigHswx200(viewIdValuePairs);
                    break;

                case EEventActionType.ZW_PollNode:
                    ConfigPage.AddView(GetPollDeviceSelectList(viewIdValuePairs));
                    break;

                case EEventActionType.ZW_Set_Configuration:
                    ContinueConfigSetConfigParam(viewIdValuePairs);
                    break;

                case EEventActionType.ZW_Set_User_Code:
                    ContinueConfigSetUserCode(viewIdValuePairs);
                    break;

                case EEventActionType.ZW_Remove_User_Code:
                    ContinueConfigRemoveUserCode(viewIdValuePairs);
                    break;

                case EEventActionType.ZW_Reset_Meter:
                case EEventActionType.ZW_Set_Meter_Rate:
                default:
                    ConfigPage.AddView(GetNewErrorLabel("This action type is no longer supported"));
                    break;
                }
            }

        /// <summary>
        /// Lists enabled network controllers that report a hex Home ID, shown by friendly name and
        /// keyed by Home ID, so the selection value is the Home ID itself.
        /// </summary>
        private SelectListView GetNetworkSelectList(Dictionary<string, string> viewIdValuePairs)
            {
            Dictionary<string, string> networks = new Dictionary<string, string>();

            foreach (NetworkController networkController in _controller.EnabledNetworkControllers)
                if (!string.IsNullOrEmpty(networkController.ZWaveHomeIdAsHex))
                    networks.Add(networkController.ZWaveHomeIdAsHex, networkController.FriendlyName);

            // Null, rather than an error label, tells OnInstantiateAction to show its no-network
            // message.
            if (networks.Count == 0)
                return null;

            SelectListView selectListView = new SelectListView(
                    NetworkSelectListId,
                    NetworkSelectListName,
                    networks.Values.ToList(),
                    networks.Keys.ToList())
                {
                UseOptionKeyAsSelectionValue = true
                };
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            // With exactly one network and nothing restored, that network is selected
            // automatically so the action type list can follow at once.
            if (selectListView.Selection == -1 && networks.Count == 1)
                selectListView.Selection = 0;

            return selectListView;
            }

        /// <summary>
        /// Returns the option key, which is the hex Home ID, or null when the list is missing or
        /// nothing is selected.
        /// </summary>
        internal string GetSelectedNetworkHomeId()
            {
            if (ConfigPage?.ContainsViewWithId(NetworkSelectListId) != true)
                return null;

            SelectListView networkSelectList = ConfigPage?.GetViewById(NetworkSelectListId) as SelectListView;
            if (networkSelectList.Selection < 0)
                return null;

            return networkSelectList.OptionKeys[networkSelectList.Selection];
            }

        /// <summary>
        /// Keys are the enum's integer values as strings; GetSelectedActionType returns them and
        /// Enum.TryParse turns them back into the enum.
        /// </summary>
        private AbstractView GetActionTypeSelectList(Dictionary<string, string> viewIdValuePairs)
            {
            if (GetSelectedNetworkHomeId() == null)
                return GetNewErrorLabel("Please select a Z-Wave network to continue.");

            Dictionary<string, string> actionTypeOptions = new Dictionary<string, string>();

            // Added before the loop so the HSWX200 action comes first; the loop skips it, since
            // Dictionary.Add throws on a second entry with the same key.
            actionTypeOptions.Add(Convert.ToInt32(EEventActionType.ZW_HSWX200_Actions).ToString(),
                    GetActionTypeString(EEventActionType.ZW_HSWX200_Actions));

            // Every enum value not named in the skip list becomes an option, so an enum value not
            // in that list is offered here.
            foreach (EEventActionType actionType in Enum.GetValues(typeof(EEventActionType)))
                {
                switch (actionType)
                    {
                    case EEventActionType.ZW_All_On:
                    case EEventActionType.ZW_All_Off:
                    case EEventActionType.ZW_Scene_On:
                    case EEventActionType.ZW_Scene_Off:
                    case EEventActionType.ZW_Protection:
                    case EEventActionType.ZW_Reset_Meter:
                    case EEventActionType.ZW_Set_Meter_Rate:
                    case EEventActionType.ZW_Suspend_Polling:
                    case EEventActionType.ZW_Resume_Polling:
                    case EEventActionType.ZW_Send_Infrared:
                    case EEventActionType.ZW_HSWX200_Actions:
                    case EEventActionType.ZW_LED_Off:
                    case EEventActionType.ZW_LED_On:
                    case EEventActionType.ZW_Panic_Mode_Off:
                    case EEventActionType.ZW_Panic_Mode_On:
                        continue;
                    }

                string itemId = Convert.ToInt32(actionType).ToString();
                actionTypeOptions.Add(itemId, GetActionTypeString(actionType));
                }

            if (actionTypeOptions.Count == 0)
                return GetNewErrorLabel(
                        "There are no Z-Wave devices in the system that can work with any of the Z-Wave Action Commands.");

            SelectListView actionTypeSelectList = new SelectListView(
                    ActionTypeSelectListId,
                    ActionTypeSelectListName,
                    actionTypeOptions.Values.ToList(),
                    actionTypeOptions.Keys.ToList())
                {
                UseOptionKeyAsSelectionValue = true
                };

            SetViewValueFromValuePairs(actionTypeSelectList, viewIdValuePairs);

            return actionTypeSelectList;
            }

        /// <summary>
        /// Returns the enum integer string of the chosen type, or null when the list is missing or
        /// unselected.
        /// </summary>
        internal string GetSelectedActionType()
            {
            if (ConfigPage?.ContainsViewWithId(ActionTypeSelectListId) != true)
                return null;

            SelectListView actionTypeSelectList = ConfigPage?.GetViewById(ActionTypeSelectListId) as SelectListView;
            if (actionTypeSelectList.Selection < 0)
                return null;

            return actionTypeSelectList.OptionKeys[actionTypeSelectList.Selection];
            }

        /// <summary>
        /// Each reader must report a selection before text is built. Size 0 shows "Use best size"
        /// and other sizes look up their label, so 2 gives "2 Bytes". The device name comes from
        /// the device mapping and is null when no mapping is found for the ref.
        /// </summary>
        private string GetPrettyStringConfigParam()
            {
            int deviceRef = GetSelectedConfigDeviceRef();
            if (deviceRef == -1)
                return PrettyStringNotConfigured;
            int paramNum = GetSelectedConfigParameterNum();
            if (paramNum < 0)
                return PrettyStringNotConfigured;
            int size = GetSelectedConfigParameterSize();
            if (size < 0)
                return PrettyStringNotConfigured;
            string paramValue = GetConfigParameterValue();
            if (string.IsNullOrEmpty(paramValue))
                return PrettyStringNotConfigured;

            string deviceName = _controller.GetDeviceMappingByDeviceRef(deviceRef)?.FullName;
            string sizeName = size == 0 ? "Use best size" : ConfigParameterSizeOptions[size.ToString()];
            return
                $"Set Configuration Parameter {paramNum} on device {deviceName} to value {paramValue} ({sizeName})";
            }

        /// <summary>
        /// Each step's view is added before it is read, and the next view appears only when that
        /// read is non-negative: device, then parameter number, then size, then value.
        /// </summary>
        private void ContinueConfigSetConfigParam(Dictionary<string, string> viewIdValuePairs)
            {
            ConfigPage.AddView(GetConfigDeviceSelectList(viewIdValuePairs));

            int configDeviceRef = GetSelectedConfigDeviceRef();
            if (configDeviceRef >= 0)
                {
                ConfigPage.AddView(GetConfigParameterSelectList(configDeviceRef, viewIdValuePairs));

                int configParamNum = GetSelectedConfigParameterNum();
                if (configParamNum >= 0)
                    {
                    ConfigPage.AddView(GetConfigParameterSizeSelectList(configParamNum, viewIdValuePairs));

                    int configParamSize = GetSelectedConfigParameterSize();
                    if (configParamSize >= 0)
                        {
                        ConfigPage.AddView(GetConfigParameterValueView(configParamSize, viewIdValuePairs));
                        }
                    }
                }
            }

        /// <summary>
        /// Offers only devices of the selected network that have a HomeSeer ref above 0 and support
        /// the CONFIGURATION command class, keyed by ref.
        /// </summary>
        private AbstractView GetConfigDeviceSelectList(Dictionary<string, string> viewIdValuePairs)
            {
            string selectedNetworkId = GetSelectedNetworkHomeId();
            if (selectedNetworkId == null)
                return GetNewErrorLabel("You must select a network before you can continue.");
            NetworkController networkController = _controller.GetNetworkControllerByHomeId(selectedNetworkId);
            if (networkController == null)
                return GetNewErrorLabel($"There are no network with this ID: {selectedNetworkId}.");

            List<DeviceMapping> deviceMappingsList = networkController.DeviceMappingsList;
            if (deviceMappingsList?.Count < 1)
                return GetNewErrorLabel("There are no devices that support config parameters");

            Dictionary<string, string> choices = new Dictionary<string, string>();
            foreach (DeviceMapping deviceMapping in deviceMappingsList)
                {
                if (deviceMapping.HsDeviceRef > 0 && deviceMapping.SupportsCC(ECommandClass.CONFIGURATION))
                    choices.Add(deviceMapping.HsDeviceRef.ToString(), deviceMapping.FullName);
                }
            if (choices.Count < 1)
                return GetNewErrorLabel("There are no devices that support config parameters");

            SelectListView selectListView = new SelectListView(
                    ConfigDeviceSelectListId,
                    "Device",
                    choices.Values.ToList(),
                    choices.Keys.ToList(), ESelectListType.SearchableDropDown)
                {
                UseOptionKeyAsSelectionValue = true
                };
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        /// <summary>
        /// Returns the device ref parsed from the selected option key, or -1 when the list is
        /// absent, unselected or its key is not a number.
        /// </summary>
        internal int GetSelectedConfigDeviceRef()
            {
            if (ConfigPage?.ContainsViewWithId(ConfigDeviceSelectListId) != true)
                return -1;

            SelectListView configDeviceSelectList =
                ConfigPage?.GetViewById(ConfigDeviceSelectListId) as SelectListView;
            if (configDeviceSelectList.Selection < 0)
                return -1;

            try
                {
                return Convert.ToInt32(configDeviceSelectList.GetSelectedOptionKey());
                }
            catch (Exception)
                {
                return -1;
                }
            }

        /// <summary>
        /// Offers parameters 0 to 255 as a plain index list, so the index equals the parameter
        /// number; a saved value of "12" restores index 12, which is parameter 12.
        /// </summary>
        private AbstractView GetConfigParameterSelectList(int selectedConfigDeviceRef,
            Dictionary<string, string> viewIdValuePairs)
            {
            if (selectedConfigDeviceRef < 0)
                return GetNewErrorLabel("You must select a device before you can continue.");

            List<string> options = new List<string>();
            for (int i = 0; i <= 255; i++)
                {
                options.Add(i.ToString());
                }

            SelectListView selectListView =
                new SelectListView(ConfigParameterSelectListId, ConfigParameterSelectListName, options);
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        /// <summary>
        /// The selection index is the parameter number itself.
        /// </summary>
        internal int GetSelectedConfigParameterNum()
            {
            if (ConfigPage?.ContainsViewWithId(ConfigParameterSelectListId) != true)
                return -1;

            SelectListView paramSelectList = ConfigPage?.GetViewById(ConfigParameterSelectListId) as SelectListView;
            if (paramSelectList.Selection < 0)
                return -1;

            return paramSelectList.Selection;
            }

        /// <summary>
        /// The parameter number argument is only checked for being non-negative; the size options
        /// are the same for every parameter.
        /// </summary>
        private AbstractView GetConfigParameterSizeSelectList(int selectedConfigParameterNum,
            Dictionary<string, string> viewIdValuePairs)
            {
            if (selectedConfigParameterNum < 0)
                return GetNewErrorLabel("You must select a parameter number before you can continue.");

            SelectListView selectListView = new SelectListView(
                    ConfigParameterSizeSelectListId,
                    ConfigParameterSizeSelectListName,
                    ConfigParameterSizeOptions.Values.ToList(),
                    ConfigParameterSizeOptions.Keys.ToList())
                {
                UseOptionKeyAsSelectionValue = true
                };
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        /// <summary>
        /// Returns 1, 2, 4 or 0 (auto) from the option key, or -1 when the list is missing,
        /// unselected or its key cannot be parsed.
        /// </summary>
        internal int GetSelectedConfigParameterSize()
            {
            if (ConfigPage?.ContainsViewWithId(ConfigParameterSizeSelectListId) != true)
                return -1;

            SelectListView configSizeSelectList =
                ConfigPage?.GetViewById(ConfigParameterSizeSelectListId) as SelectListView;
            if (configSizeSelectList.Selection < 0)
                return -1;

            try
                {
                return Convert.ToInt32(configSizeSelectList.GetSelectedOptionKey());
                }
            catch (Exception)
                {
                return -1;
                }
            }

        /// <summary>
        /// A number input; its value is range-checked against the selected size in
        /// OnConfigItemUpdate, not here.
        /// </summary>
        private AbstractView GetConfigParameterValueView(int selectedConfigParameterSize,
            Dictionary<string, string> viewIdValuePairs)
            {
            if (selectedConfigParameterSize < 0)
                return GetNewErrorLabel("You must select a parameter size before you can continue.");

            InputView inputView = new InputView(ConfigParameterValueInputId, ConfigParameterValueViewName,
                EInputType.Number);
            SetViewValueFromValuePairs(inputView, viewIdValuePairs);

            return inputView;
            }

        /// <summary>
        /// Returns the raw input text, or null when the input is not on the page.
        /// </summary>
        internal string GetConfigParameterValue()
            {
            if (ConfigPage?.ContainsViewWithId(ConfigParameterValueInputId) != true)
                return null;

            InputView v = ConfigPage?.GetViewById(ConfigParameterValueInputId) as InputView;
            return v?.Value;
            }

        /// <summary>
        /// Uses the visible option label, so a feature appears with its bullet prefix.
        /// </summary>
        private string GetPrettyStringPollNode()
            {
            if (GetSelectedPollNodeRef() < 0)
                return PrettyStringNotConfigured;

            string pollNode = GetSelectedPollNodeLabel();
            return
                $"Poll {pollNode} for status";
            }

        /// <summary>
        /// Builds one flat list per network: each device with a HomeSeer ref above 0, followed by
        /// each of its feature refs shown with an indented bullet. Keys are refs, so the chosen
        /// value may be a device or a feature, and DevOrFeatRef in OnRunAction receives either.
        /// </summary>
        private AbstractView GetPollDeviceSelectList(Dictionary<string, string> viewIdValuePairs)
            {
            string selectedNetworkId = GetSelectedNetworkHomeId();
            if (selectedNetworkId == null)
                return GetNewErrorLabel("You must select a network before you can continue.");
            NetworkController networkController = _controller.GetNetworkControllerByHomeId(selectedNetworkId);
            if (networkController == null)
                return GetNewErrorLabel($"There are no network with this ID: {selectedNetworkId}.");

            List<DeviceMapping> deviceMappingsList = networkController.DeviceMappingsList;
            if (deviceMappingsList?.Count < 1)
                return GetNewErrorLabel("There are no valid nodes to poll.");

            Dictionary<string, string> choices = new Dictionary<string, string>();
            foreach (DeviceMapping deviceMapping in deviceMappingsList)
                {
                if (deviceMapping.HsDeviceRef > 0)
                    {
                    choices.Add(deviceMapping.HsDeviceRef.ToString(), deviceMapping.FullName);
                    foreach (FeatureMappingBase fm in deviceMapping.GetAllFeatureMappings())
                        {
                        foreach (int featureRef in fm.GetFeatureRefs())
                            choices.Add(featureRef.ToString(), "  • " + deviceMapping.GetFeatureName(featureRef));
                        }
                    }
                }
            if (choices.Count < 1)
                return GetNewErrorLabel("There are no devices that support polling");

            SelectListView selectListView = new SelectListView(
                NodeSelectListId,
                NodeSelectListName,
                choices.Values.ToList(),
                choices.Keys.ToList(), ESelectListType.SearchableDropDown) {UseOptionKeyAsSelectionValue = true};
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        /// <summary>
        /// Parses the selected key back to the device or feature ref; returns -1 when the list is
        /// absent, unselected or its key cannot be parsed.
        /// </summary>
        internal int GetSelectedPollNodeRef()
            {
            if (ConfigPage?.ContainsViewWithId(NodeSelectListId) != true)
                return -1;

            SelectListView nodeSelectList = ConfigPage?.GetViewById(NodeSelectListId) as SelectListView;
            if (nodeSelectList.Selection < 0)
                return -1;

            try
                {
                return Convert.ToInt32(nodeSelectList.GetSelectedOptionKey());
                }
            catch (Exception)
                {
                return -1;
                }
            }

        private string GetSelectedPollNodeLabel()
            {
            if (ConfigPage?.ContainsViewWithId(NodeSelectListId) != true)
                return null;

            SelectListView nodeSelectList = ConfigPage?.GetViewById(NodeSelectListId) as SelectListView;
            if (nodeSelectList.Selection < 0)
                return null;

            return nodeSelectList.GetSelectedOption();
            }

        /// <summary>
        /// Only the code length is shown, as in "the 4 digit code provided", so the code itself
        /// never appears in the description. The alias is appended only when it is not empty.
        /// </summary>
        private string GetPrettyStringSetUserCode()
            {
            if (GetSelectedUserCodeDeviceRef() == -1)
                return PrettyStringNotConfigured;
            if (GetSelectedUserCode() == -1)
                return PrettyStringNotConfigured;
            string code = GetUserCode();
            if (code == null)
                return PrettyStringNotConfigured;

            string userCode = GetSelectedUserCodeLabel();
            string deviceName = GetSelectedUserCodeDeviceLabel();
            string msg = $"Set code {userCode} on device {deviceName} to the {code.Length} digit code provided";
            string alias = GetSelectedUserCodeAlias();
            if (!string.IsNullOrEmpty(alias))
                msg += $" and set the alias to {alias}";
            return msg;
            }

        private string GetPrettyStringRemoveUserCode()
            {
            if (GetSelectedUserCodeDeviceRef() == -1)
                return PrettyStringNotConfigured;
            if (GetSelectedUserCode() == -1)
                return PrettyStringNotConfigured;

            string userCode = GetSelectedUserCodeLabel();
            string deviceName = GetSelectedUserCodeDeviceLabel();
            return $"Remove code {userCode} on device {deviceName}";
            }

        /// <summary>
        /// Device list first, then the user slot list once a device is chosen, then the code and
        /// alias inputs once a slot is chosen.
        /// </summary>
        private void ContinueConfigSetUserCode(Dictionary<string, string> viewIdValuePairs)
            {
            ConfigPage.AddView(GetUserCodeDeviceSelectList(viewIdValuePairs));

            int userCodeDeviceRef = GetSelectedUserCodeDeviceRef();
            if (userCodeDeviceRef >= 0)
                {
                ConfigPage.AddView(GetUserCodeSelectList(userCodeDeviceRef, viewIdValuePairs));

                int userCode = GetSelectedUserCode();
                if (userCode >= 0)
                    {
                    ConfigPage.AddView(GetUserCodeNumberInput(userCode, viewIdValuePairs));
                    ConfigPage.AddView(GetUserCodeAliasInput(userCode, viewIdValuePairs));
                    }
                }
            }

        /// <summary>
        /// Same as the set-code flow but stops after the user slot; EventActionRemoveUserCode takes
        /// only the device and the slot.
        /// </summary>
        private void ContinueConfigRemoveUserCode(Dictionary<string, string> viewIdValuePairs)
            {
            ConfigPage.AddView(GetUserCodeDeviceSelectList(viewIdValuePairs));

            int userCodeDeviceRef = GetSelectedUserCodeDeviceRef();
            if (userCodeDeviceRef >= 0)
                ConfigPage.AddView(GetUserCodeSelectList(userCodeDeviceRef, viewIdValuePairs));
            }

        /// <summary>
        /// Offers devices with a HomeSeer ref above 0 that support USER_CODE and report at least
        /// one user code slot.
        /// </summary>
        private AbstractView GetUserCodeDeviceSelectList(Dictionary<string, string> viewIdValuePairs)
            {
            string selectedNetworkId = GetSelectedNetworkHomeId();
            if (selectedNetworkId == null)
                return GetNewErrorLabel("You must select a network before you can continue.");
            NetworkController networkController = _controller.GetNetworkControllerByHomeId(selectedNetworkId);
            if (networkController == null)
                return GetNewErrorLabel($"There are no network with this ID: {selectedNetworkId}.");

            List<DeviceMapping> deviceMappingsList = networkController.DeviceMappingsList;
            if (deviceMappingsList?.Count < 1)
                return GetNewErrorLabel("There are no devices");

            Dictionary<string, string> choices = new Dictionary<string, string>();
            foreach (DeviceMapping deviceMapping in deviceMappingsList)
                {
                if (deviceMapping.HsDeviceRef > 0 && deviceMapping.SupportsCC(ECommandClass.USER_CODE) &&
                    deviceMapping.GetUserCodeNumber() > 0)
                    choices.Add(deviceMapping.HsDeviceRef.ToString(), deviceMapping.FullName);
                }
            if (choices.Count < 1)
                return GetNewErrorLabel("There are no devices that support user codes");

            SelectListView selectListView = new SelectListView(
                    UserCodeNodeSelectListId,
                    UserCodeDeviceSelectListName,
                    choices.Values.ToList(),
                    choices.Keys.ToList()) {UseOptionKeyAsSelectionValue = true};
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        internal int GetSelectedUserCodeDeviceRef()
            {
            if (ConfigPage?.ContainsViewWithId(UserCodeNodeSelectListId) != true)
                return -1;

            SelectListView userCodeSelectList = ConfigPage?.GetViewById(UserCodeNodeSelectListId) as SelectListView;
            if (userCodeSelectList.Selection < 0)
                return -1;

            try
                {
                return Convert.ToInt32(userCodeSelectList.GetSelectedOptionKey());
                }
            catch (Exception)
                {
                return -1;
                }
            }

        private string GetSelectedUserCodeDeviceLabel()
            {
            if (ConfigPage?.ContainsViewWithId(UserCodeNodeSelectListId) != true)
                return null;

            SelectListView userCodeSelectList = ConfigPage?.GetViewById(UserCodeNodeSelectListId) as SelectListView;
            if (userCodeSelectList.Selection < 0)
                return null;

            return userCodeSelectList.GetSelectedOption();
            }

        /// <summary>
        /// Builds "User 1" to "User N" from the mapping's slot count and appends any stored alias
        /// in brackets, as in "User 3 (alias)". If the mapping is null, the lifted comparison i
        /// &lt;= null is false and the list stays empty.
        /// </summary>
        private AbstractView GetUserCodeSelectList(int selectedNodeRef, Dictionary<string, string> viewIdValuePairs)
            {
            if (selectedNodeRef < 0)
                return GetNewErrorLabel("You must select a device before you can continue.");
            DeviceMapping valueMapping = _controller.GetDeviceMappingByDeviceRef(selectedNodeRef);
            List<string> options = new List<string>();
            for (int i = 1; i <= valueMapping?.GetUserCodeNumber(); i++)
                {
                string codeName = $"User {i}";
                string alias = valueMapping?.GetUserCodeAlias(i);
                if (!string.IsNullOrEmpty(alias))
                    codeName += $" ({alias})";
                options.Add(codeName);
                }

            SelectListView selectListView =
                new SelectListView(UserCodeNumberSelectListId, UserCodeSelectListName, options);
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        /// <summary>
        /// The list starts at User 1, so index 0 maps to user 1. The result is Selection + 1, or -1
        /// when nothing is chosen.
        /// </summary>
        internal int GetSelectedUserCode()
            {
            if (ConfigPage?.ContainsViewWithId(UserCodeNumberSelectListId) != true)
                return -1;

            SelectListView userCodeSelectList = ConfigPage?.GetViewById(UserCodeNumberSelectListId) as SelectListView;
            if (userCodeSelectList.Selection < 0)
                return -1;

            return userCodeSelectList.Selection + 1;
            }

        /// <summary>
        /// Returns an empty string, not null, when the list is absent; the label includes any
        /// alias.
        /// </summary>
        internal string GetSelectedUserCodeLabel()
            {
            if (ConfigPage?.ContainsViewWithId(UserCodeNumberSelectListId) != true)
                return "";

            return (ConfigPage?.GetViewById(UserCodeNumberSelectListId) as SelectListView).GetSelectedOption();
            }

        /// <summary>
        /// A password input, so the code is masked on screen; its digits and length are enforced by
        /// OnConfigItemUpdate.
        /// </summary>
        private AbstractView GetUserCodeNumberInput(int selectedUserCode, Dictionary<string, string> viewIdValuePairs)
            {
            if (selectedUserCode < 0)
                return GetNewErrorLabel("You must select a user code before you can continue.");

            InputView userCodeInput = new InputView(UserCodeInputId, UserCodeInputName, EInputType.Password);
            SetViewValueFromValuePairs(userCodeInput, viewIdValuePairs);
            return userCodeInput;
            }

        internal string GetUserCode()
            {
            if (ConfigPage?.ContainsViewWithId(UserCodeInputId) != true)
                return null;

            return (ConfigPage?.GetViewById(UserCodeInputId) as InputView).GetStringValue();
            }

        /// <summary>
        /// Optional text, passed as Alias when the code is set.
        /// </summary>
        private AbstractView GetUserCodeAliasInput(int selectedUserCode, Dictionary<string, string> viewIdValuePairs)
            {
            if (selectedUserCode < 0)
                return GetNewErrorLabel("You must select a user code before you can continue.");

            InputView aliasInput = new InputView(UserCodeAliasInputId, UserCodeAliasInputName, EInputType.Text);
            SetViewValueFromValuePairs(aliasInput, viewIdValuePairs);
            return aliasInput;
            }

        internal string GetSelectedUserCodeAlias()
            {
            if (ConfigPage?.ContainsViewWithId(UserCodeAliasInputId) != true)
                return null;

            return (ConfigPage?.GetViewById(UserCodeAliasInputId) as InputView).GetStringValue();
            }

        /// <summary>
        /// Starts every description with the device name, or "All (network)" for ref 0, then
        /// appends the part for the chosen LED action.
        /// </summary>
        private string GetPrettyStringHswx200()
            {
            StringBuilder ret = new StringBuilder("Set RGB LEDs on " + GetSelectedHswx200DeviceName() + " :");

            int action = GetSelectedHswx200Action();
            switch (action)
                {
                case (int)Constants.eAction_HSWX200.SetHvacIndicatorColor:
                    int normalColorIdx = GetSelectedHswx200Color();
                    if (normalColorIdx < 0)
                        return PrettyStringNotConfigured;
                    // Indexes the normal color list, where 0 is White.
                    return ret + " Set Normal Mode Color to " + Hswx200NormalColorOptions[normalColorIdx];

                case (int)Constants.eAction_HSWX200.LedStatusModeConfig:
                    int ledNum = GetSelectedHswx200LedNumber();
                    int statusColorIdx = GetSelectedHswx200Color();
                    int blinkState = GetSelectedHswx200BlinkState();
                    // When ledNum is -1 the switch below returns before indexing; every other LED
                    // number needs a valid color here first.
                    if (ledNum != -1 && statusColorIdx < 0)
                        return PrettyStringNotConfigured;
                    switch (ledNum)
                        {
                        // -2 means no LED number list was shown for this device, so the text names
                        // no LED number.
                        case -2:
                            // statusColorIdx has already been checked above before indexing.
                            ret.Append(" Set Status Mode Color to " + Hswx200StatusColorOptions[statusColorIdx]);
                            break;
                        case -1:
                            return PrettyStringNotConfigured;
                        // 99 is the key of the "All" entry in the LED number lists.
                        case 99:
                            ret.Append(
                                " Set ALL Status Mode LED's to " + Hswx200StatusColorOptions[statusColorIdx]);
                            break;
                        default:
                            ret.Append($" Set Status Mode LED {ledNum} to {Hswx200StatusColorOptions[statusColorIdx]}");
                            break;
                        }
                    // -1 means there is no toggle and the color is not Off; 0 also covers the Off
                    // color, which has no toggle.
                    switch (blinkState)
                        {
                        case -1:
                            return PrettyStringNotConfigured;
                        case 0:
                            ret.Append(" and do not blink");
                            break;
                        case 1:
                            ret.Append(" and blink");
                            break;
                        }
                    return ret.ToString();

                case (int)Constants.eAction_HSWX200.HvacStatusModeConfig:
                    int deviceMode = GetSelectedHswx200Mode();
                    if (deviceMode < 0)
                        return PrettyStringNotConfigured;
                    return ret + " Set Device Mode to " + Hswx200ModeOptions[deviceMode];

                default:
                    return PrettyStringNotConfigured;
                }
            }

        /// <summary>
        /// The LED number step is skipped when GetHswx200LedNumberSelectList returns null, which
        /// happens when the node reports IsHSWS200 or the mapping has no node; the color list then
        /// follows the action list directly.
        /// </summary>
        private void ContinueConfigHswx200(Dictionary<string, string> viewIdValuePairs)
            {
            ConfigPage.AddView(GetHswx200DeviceSelectList(viewIdValuePairs));

            int hswx200DeviceRef = GetSelectedHswx200DeviceRef();
            if (hswx200DeviceRef >= 0)
                {
                ConfigPage.AddView(GetHswx200ActionSelectList(hswx200DeviceRef, viewIdValuePairs));

                int actionType = GetSelectedHswx200Action();
                switch (actionType)
                    {
                    case (int)Constants.eAction_HSWX200.SetHvacIndicatorColor:
                        ConfigPage.AddView(GetHswx200ColorSelectList(actionType, viewIdValuePairs));
                        break;

                    case (int)Constants.eAction_HSWX200.LedStatusModeConfig:
                        AbstractView v = GetHswx200LedNumberSelectList(viewIdValuePairs);
                        int ledNum = -1;
                        if (v != null)
                            {
                            ConfigPage.AddView(v);
                            ledNum = GetSelectedHswx200LedNumber();
                            }

                        // Color is offered when there is no LED list, or once an LED number (1 to
                        // 7, or 99 for All) is chosen.
                        if (v == null || ledNum >= 0)
                            {
                            ConfigPage.AddView(GetHswx200ColorSelectList(actionType, viewIdValuePairs));

                            int statusColorIdx = GetSelectedHswx200Color();
                            // The blink toggle needs a color first; for Off (index 0) the helper
                            // returns null and no toggle is added.
                            if (statusColorIdx >= 0)
                                {
                                AbstractView blinkToggle =
                                    GetHswx200LedBlinkToggle(statusColorIdx, viewIdValuePairs);
                                if (blinkToggle != null)
                                    ConfigPage.AddView(blinkToggle);
                                }
                            }
                        break;

                    case (int)Constants.eAction_HSWX200.HvacStatusModeConfig:
                        ConfigPage.AddView(GetHswx200ModeSelectList(actionType, viewIdValuePairs));
                        break;
                    }
                }
            }

        /// <summary>
        /// Starts with an "All" choice keyed "0", then adds each device with a HomeSeer ref above 0
        /// whose node reports IsHSWX200, keyed by ref.
        /// </summary>
        private AbstractView GetHswx200DeviceSelectList(Dictionary<string, string> viewIdValuePairs)
            {
            string selectedNetworkId = GetSelectedNetworkHomeId();
            if (selectedNetworkId == null)
                return GetNewErrorLabel("You must select a network before you can continue.");
            NetworkController networkController = _controller.GetNetworkControllerByHomeId(selectedNetworkId);
            if (networkController == null)
                return GetNewErrorLabel($"There are no network with this ID: {selectedNetworkId}.");

            List<DeviceMapping> deviceMappingsList = networkController.DeviceMappingsList;
            if (deviceMappingsList?.Count < 1)
                return GetNewErrorLabel("There are no HomeSeer Switch devices.");

            Dictionary<string, string> choices = new Dictionary<string, string>();
            choices.Add("0", "All");
            foreach (DeviceMapping deviceMapping in deviceMappingsList)
                {
                if (deviceMapping.HsDeviceRef > 0 && deviceMapping.ZWaveNode.IsHSWX200())
                    {
                    choices.Add(deviceMapping.HsDeviceRef.ToString(), deviceMapping.FullName);
                    }
                }
            if (choices.Count < 1)
                return GetNewErrorLabel("There are no HomeSeer Switch type devices.");

            SelectListView selectListView = new SelectListView(
                    Hswx200DeviceSelectListId,
                    "Device",
                    choices.Values.ToList(),
                    choices.Keys.ToList(), ESelectListType.SearchableDropDown)
                {
                UseOptionKeyAsSelectionValue = true
                };
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        /// <summary>
        /// Returns 0 for "All", a device ref otherwise, or -1 when the list is absent, unselected
        /// or its key cannot be parsed.
        /// </summary>
        internal int GetSelectedHswx200DeviceRef()
            {
            if (ConfigPage?.ContainsViewWithId(Hswx200DeviceSelectListId) != true)
                return -1;

            SelectListView hswx200DeviceSelectList =
                ConfigPage?.GetViewById(Hswx200DeviceSelectListId) as SelectListView;
            if (hswx200DeviceSelectList.Selection < 0)
                return -1;

            try
                {
                return Convert.ToInt32(hswx200DeviceSelectList.GetSelectedOptionKey());
                }
            catch (Exception)
                {
                return -1;
                }
            }

        /// <summary>
        /// Index 0 is treated as the "All" entry and shown with the selected network's friendly
        /// name; otherwise the option label is returned.
        /// </summary>
        internal string GetSelectedHswx200DeviceName()
            {
            if (ConfigPage?.ContainsViewWithId(Hswx200DeviceSelectListId) != true)
                return null;

            SelectListView hswx200DeviceSelectList =
                ConfigPage?.GetViewById(Hswx200DeviceSelectListId) as SelectListView;
            if (hswx200DeviceSelectList.Selection < 0)
                return null;

            try
                {
                if (hswx200DeviceSelectList.Selection == 0)
                    {
                    string networkId = GetSelectedNetworkHomeId();
                    NetworkController network = _controller.GetNetworkControllerByHomeId(networkId);
                    return "All (" + network?.FriendlyName + ")";
                    }
                return hswx200DeviceSelectList.GetSelectedOption();
                }
            catch (Exception)
                {
                return null;
                }
            }

        /// <summary>
        /// Plain index list of the three action kinds; the index is the value compared with
        /// Constants.eAction_HSWX200.
        /// </summary>
        private AbstractView GetHswx200ActionSelectList(int selectedDeviceRef, Dictionary<string, string> viewIdValuePairs)
            {
            if (selectedDeviceRef < 0)
                return GetNewErrorLabel("You must select a device before you can continue.");

            SelectListView selectListView = new SelectListView(Hswx200ActionSelectListId, Hswx200ActionSelectListName,
                Hswx200ActionOptions);
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        /// <summary>
        /// Returns the raw Selection with no check, and callers treat a negative value as nothing
        /// chosen.
        /// </summary>
        internal int GetSelectedHswx200Action()
            {
            if (ConfigPage?.ContainsViewWithId(Hswx200ActionSelectListId) != true)
                return -1;

            SelectListView hswx200ActionSelectList =
                ConfigPage?.GetViewById(Hswx200ActionSelectListId) as SelectListView;
            return hswx200ActionSelectList.Selection;
            }

        /// <summary>
        /// Both color lists share one view id, so the stored color index is read against the list
        /// for the current action. Index 1 is Red in both lists, but index 0 is White for normal
        /// mode and Off for status mode.
        /// </summary>
        private AbstractView GetHswx200ColorSelectList(int selectedAction,
            Dictionary<string, string> viewIdValuePairs)
            {
            switch (selectedAction)
                {
                case (int)Constants.eAction_HSWX200.SetHvacIndicatorColor:
                    SelectListView normalListView = new SelectListView(Hswx200LedColorSelectListId,
                        Hswx200LedColorSelectListName,
                        Hswx200NormalColorOptions);
                    SetViewValueFromValuePairs(normalListView, viewIdValuePairs);
                    return normalListView;

                case (int)Constants.eAction_HSWX200.LedStatusModeConfig:
                    SelectListView statusListView = new SelectListView(Hswx200LedColorSelectListId,
                        Hswx200LedColorSelectListName,
                        Hswx200StatusColorOptions);
                    SetViewValueFromValuePairs(statusListView, viewIdValuePairs);
                    return statusListView;

                // The mode action has no color step.
                case (int)Constants.eAction_HSWX200.HvacStatusModeConfig:
                    return null;

                default:
                    return GetNewErrorLabel("You must select an action before you can continue.");
                }
            }

        /// <summary>
        /// Returns the raw index into whichever color list is on the page, or -1 when none is.
        /// </summary>
        internal int GetSelectedHswx200Color()
            {
            if (ConfigPage?.ContainsViewWithId(Hswx200LedColorSelectListId) != true)
                return -1;

            SelectListView hswx200ActionSelectList =
                ConfigPage?.GetViewById(Hswx200LedColorSelectListId) as SelectListView;
            return hswx200ActionSelectList.Selection;
            }

        /// <summary>
        /// Picks the LED range by device. Ref 0 ("All") and nodes where IsHSWD200orHSWX300 is true
        /// get LEDs 1 to 7, other nodes get 1 to 4. Nodes where IsHSWS200 is true, or mappings
        /// without a node, get no list (null). Every list also has "All" keyed 99.
        /// </summary>
        private AbstractView GetHswx200LedNumberSelectList(Dictionary<string, string> viewIdValuePairs)
            {
            int selectedDeviceRef = GetSelectedHswx200DeviceRef();
            if (selectedDeviceRef < 0)
                return GetNewErrorLabel("You must select a device before you can continue.");

            Dictionary<string, string> ledRange = new Dictionary<string, string>
                {
                    {"99", "All"},
                    {"1", "1"},
                    {"2", "2"},
                    {"3", "3"},
                    {"4", "4"},
                };
            // Copies the "All" and 1 to 4 entries and extends them with 5 to 7.
            Dictionary<string, string> hswx300Range = new Dictionary<string, string>(ledRange);
            hswx300Range.Add("5", "5");
            hswx300Range.Add("6", "6");
            hswx300Range.Add("7", "7");

            SelectListView selectListView = null;
            if (selectedDeviceRef == 0)
                {
                selectListView = new SelectListView(Hswx200LedNumberSelectListId, Hswx200LedNumberSelectListName,
                    hswx300Range.Values.ToList(), hswx300Range.Keys.ToList()) {UseOptionKeyAsSelectionValue = true};
                }
            else
                {
                DeviceMapping d = _controller.GetDeviceMappingByDeviceRef(selectedDeviceRef);
                if (d?.ZWaveNode == null || d.ZWaveNode.IsHSWS200())
                    selectListView = null;
                else if (d.ZWaveNode.IsHSWD200orHSWX300())
                    {
                    selectListView = new SelectListView(Hswx200LedNumberSelectListId,
                        Hswx200LedNumberSelectListName,
                        hswx300Range.Values.ToList(), hswx300Range.Keys.ToList()) {UseOptionKeyAsSelectionValue = true};
                    }
                else
                    {
                    selectListView = new SelectListView(Hswx200LedNumberSelectListId, Hswx200LedNumberSelectListName,
                        ledRange.Values.ToList(), ledRange.Keys.ToList()) {UseOptionKeyAsSelectionValue = true};
                    }
                }

            // Does nothing when the view is null, so the no-list case needs no separate handling
            // here.
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);

            return selectListView;
            }

        /// <summary>
        /// Three outcomes: -2 when no LED list is on the page, -1 when it is present but unset or
        /// unparsable, otherwise its key, 1 to 7 or 99 for All.
        /// </summary>
        internal int GetSelectedHswx200LedNumber()
            {
            if (ConfigPage?.ContainsViewWithId(Hswx200LedNumberSelectListId) != true)
                return -2;

            SelectListView hswx200LedNumberSelectList =
                ConfigPage?.GetViewById(Hswx200LedNumberSelectListId) as SelectListView;
            if (hswx200LedNumberSelectList.Selection < 0)
                return -1;

            try
                {
                return Convert.ToInt32(hswx200LedNumberSelectList.GetSelectedOptionKey());
                }
            catch (Exception)
                {
                return -1;
                }
            }

        /// <summary>
        /// Offered only for the status-mode action with a color other than Off; otherwise returns
        /// null, which the caller skips.
        /// </summary>
        private AbstractView GetHswx200LedBlinkToggle(int selectedColorIndex, Dictionary<string, string> viewIdValuePairs)
            {
            int selectedAction = GetSelectedHswx200Action();
            if (selectedAction < 0)
                return GetNewErrorLabel("You must select an action before you can continue.");
            if (selectedAction != (int)Constants.eAction_HSWX200.LedStatusModeConfig)
                return null;

            // No LED blink for the 'Off' color, so don't show the toggle if it's selected.
            if (selectedColorIndex == 0)
                return null;

            ToggleView ledBlinkToggle =
                new ToggleView(Hswx200LedBlinkToggleId, Hswx200LedBlinkToggleName, false);
            SetViewValueFromValuePairs(ledBlinkToggle, viewIdValuePairs);
            return ledBlinkToggle;
            }

        /// <summary>
        /// Returns 1 or 0 from the toggle through Convert.ToInt32 on its bool. Without a toggle, 0
        /// is returned only when Off is chosen; otherwise -1 marks it as not configured.
        /// </summary>
        internal int GetSelectedHswx200BlinkState()
            {
            if (ConfigPage?.ContainsViewWithId(Hswx200LedBlinkToggleId) != true)
                {
                // If we aren't showing the toggle, it means the 'Off' color is selected, so ok to not blink.
                if (GetSelectedHswx200Color() == 0)
                    return 0;

                return -1;
                }

            ToggleView hswx200LedBlinkToggle = ConfigPage?.GetViewById(Hswx200LedBlinkToggleId) as ToggleView;
            if (hswx200LedBlinkToggle == null)
                return -1;

            try
                {
                return Convert.ToInt32(hswx200LedBlinkToggle.IsEnabled);
                }
            catch (Exception)
                {
                return -1;
                }
            }

        /// <summary>
        /// Returns null for any action other than the mode action, and an error label when no
        /// action is chosen.
        /// </summary>
        private AbstractView GetHswx200ModeSelectList(int selectedAction, Dictionary<string, string> viewIdValuePairs)
            {
            if (selectedAction < 0)
                return GetNewErrorLabel("You must select an action before you can continue.");

            if (selectedAction != (int)Constants.eAction_HSWX200.HvacStatusModeConfig)
                return null;

            SelectListView selectListView =
                new SelectListView(Hswx200ModeSelectListId, Hswx200ModeSelectListName, Hswx200ModeOptions);
            SetViewValueFromValuePairs(selectListView, viewIdValuePairs);
            return selectListView;
            }

        /// <summary>
        /// Index 0 is Normal and 1 is Status.
        /// </summary>
        internal int GetSelectedHswx200Mode()
            {
            if (ConfigPage?.ContainsViewWithId(Hswx200ModeSelectListId) != true)
                return -1;

            SelectListView hswx200ModeSelectList = ConfigPage?.GetViewById(Hswx200ModeSelectListId) as SelectListView;
            if (hswx200ModeSelectList.Selection < 0)
                return -1;

            return hswx200ModeSelectList.Selection;
            }

        /// <summary>
        /// Sets UseOptionKeyAsSelectionValue again on the keyed lists of a page that already
        /// exists. The ids listed are the lists built with option keys; the parameter number, user
        /// slot, HSWX200 action, color and mode lists are index-based and left alone. Without the
        /// flag, SetViewValueFromValuePairs would treat a stored key such as a device ref as an
        /// index.
        /// </summary>
        private void FixSelectListViews()
            {
            if (ConfigPage == null)
                return;

            foreach (AbstractView view in ConfigPage.Views)
                {
                if (!(view is SelectListView selectListView))
                    continue;

                if (view.Id == NetworkSelectListId
                    || view.Id == ActionTypeSelectListId
                    || view.Id == ConfigDeviceSelectListId
                    || view.Id == ConfigParameterSizeSelectListId
                    || view.Id == NodeSelectListId
                    || view.Id == UserCodeNodeSelectListId
                    || view.Id == Hswx200DeviceSelectListId
                    || view.Id == Hswx200LedNumberSelectListId)
                    selectListView.UseOptionKeyAsSelectionValue = true;
                }
            }

        /// <summary>
        /// Restores one saved value into a freshly built view. A keyed list selects the option
        /// whose key equals the value wherever it sits, and a value with no matching key leaves the
        /// selection unchanged. An index list parses the value as an index and ignores it when out
        /// of range. Inputs take the text as is, and toggles receive it through UpdateValue.
        /// </summary>
        private void SetViewValueFromValuePairs(AbstractView view, Dictionary<string, string> viewIdValuePairs)
            {
            if (view == null || viewIdValuePairs?.ContainsKey(view.Id) != true)
                return;

            string value = viewIdValuePairs[view.Id];
            if (view is SelectListView selectListView)
                {
                if (selectListView.UseOptionKeyAsSelectionValue && selectListView.OptionKeys != null)
                    {
                    int index = 0;
                    foreach (string optionKey in selectListView.OptionKeys)
                        {
                        if (optionKey == value)
                            {
                            selectListView.Selection = index;
                            return;
                            }
                        index++;
                        }
                    }
                else if (selectListView.Options != null)
                    {
                    // Convert.ToInt32 throws on non-numeric text; this method has no catch for it.
                    int selection = Convert.ToInt32(value);
                    if (selection < selectListView.Options.Count && selection >= 0)
                        selectListView.Selection = selection;
                    }
                }
            else if (view is InputView inputView)
                inputView.Value = value;
            else if (view is ToggleView toggleView)
                toggleView.UpdateValue(value);
            }
        }
    }
