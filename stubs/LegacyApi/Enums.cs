// Stand-in for the legacy plugin API's enums. Names that callers spell in several ways share one value.
using System;

namespace HomeSeerAPI
{
    public static class Enums
    {
        public enum CAPIControlType
        {
            Not_Specified = 1,
            Values = 2,
            Single_Text_from_List = 3,
            List_Text_from_List = 4,
            Button = 5,
            ValuesRange = 6,
            Values_Range_Dropdown = 6,
            ValuesRangeSlider = 7,
            Values_Range_Slider = 7,
            TextList = 8,
            TextBox_Number = 9,
            TextBox_String = 10,
            Radio_Option = 11,
            Button_Script = 12,
            Color_Picker = 13,
            ColorPicker = 13
        }

        public enum CAPIControlButtonImage
        {
            Not_Specified = 0,
            Use_Status_Value = 1,
            Use_Custom = 2
        }

        /// <summary>Device option bits (device Misc).</summary>
        [Flags]
        public enum dvMISC : uint
        {
            SHOW_VALUES = 0x1,
            VOICE_COMMAND = 0x2,
            AUTO_VOICE_COMMAND = 0x2,
            VOICE_CONTROLED = 0x2,
            NO_STATUS_TRIGGER = 0x4,
            NO_LOG = 0x8,
            NO_LOGCHANGES = 0x8,
            STATUS_ONLY = 0x10,
            SHOW_AS_SCENE = 0x20,
            INCLUDE_POWERFAIL = 0x40,
            INCLUDE_IN_POWERFAIL_RECOVERY = 0x40,
            PWR_FAIL = 0x40,
            NO_Graphic_Display = 0x80,
            CONTROL_POPUP = 0x100,
            SHOW_GENERATE_VOICE_COMMAND = 0x200,
            SHOW_CONFIRM_VOICE_COMMAND = 0x400,
            VOICE_COMMAND_CONFIRM = 0x400,
            SET_DOES_NOT_CHANGE_LAST_CHANGE = 0x800,
            LAST_CHANGE_EVENT_ONSTATUSCHANGE = 0x1000,
            CONTROL_ONLY = 0x2000,
            AVOID_GET = 0x4000,
            SHOW_MOBILE = 0x8000,
            HIDE_IN_MOBILE = 0x10000,
            HIDDEN = 0x20000,
            IS_LIGHT = 0x40000,
            ALEXA = 0x80000,
            GOOGLE = 0x100000,
            SHOW_URL_EVENTS = 0x200000,
            LOG_ALL_CHANGES = 0x400000,
            LOG_DEVICE_CHANGES = 0x800000,
            LOG_EVENT_CHANGES = 0x1000000
        }

        /// <summary>The same device option bits under the names the device page uses.</summary>
        [Flags]
        public enum DeviceMisc : uint
        {
            Used_By_Voice_Command = dvMISC.VOICE_COMMAND,
            NoLog = dvMISC.NO_LOG,
            StatusOnly = dvMISC.STATUS_ONLY,
            Powerfail = dvMISC.INCLUDE_POWERFAIL,
            UsePopUpForControl = dvMISC.CONTROL_POPUP,
            Voice_Cmd_Silent = dvMISC.VOICE_COMMAND_CONFIRM,
            NO_LASTCHANGE_UPDATE = dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE,
            HideFromMobile = dvMISC.HIDE_IN_MOBILE,
            HideFromView = dvMISC.HIDDEN,
            IsLight = dvMISC.IS_LIGHT
        }

        /// <summary>
        /// Licence state. The numbers are those the host's own code passes around as plain codes (1 unlicensed,
        /// 2 trial, 3 licensed, 4 ready to license; 0 means no plug-in found and is no state), so a code never
        /// reads as a better state than it stands for. Spellings of one state share its value.
        /// </summary>
        public enum REGISTRATION_MODES
        {
            REG_UNREG = 1,
            NOT_REGISTERED = 1,
            NO_REGISTRATION = 1,
            NoLicence = 1,
            eUnregistered = 1,
            REG_TRIAL = 2,
            TRIAL_MODE = 2,
            Trial = 2,
            RMM_Trial = 2,
            MODE_TRIAL_VALID = 2,
            REGISTERED_TRIAL = 2,
            RegistrationStatusTrial = 2,
            REG_REGISTERED = 3,
            REGISTERED = 3,
            USUAL_MODE = 3,
            RegistrationStatusRegistered = 3,
            REG_LICENSED = 3,
            MODE_LICENSED = 3,
            Purchashed = 3,
            RMM_Commercial = 3,
            REG_READY_TO_REGISTER = 4,
            REG_READY_TO_LICENSE = 4,
            REG_KEYED = 5,
            MODE_TRIAL_EXPIRED = 6,
            MODE_TRIAL_NOT_USED = 7,
            HSPlusMaker = 8
        }

        public enum editions
        {
            Standard = 1,
            Professional = 2,
            proSuper = 3
        }

        public enum eRelationship
        {
            Not_Set = 0,
            Indeterminate = 1,
            Parent_Root = 2,
            Standalone = 3,
            Child = 4,
            Feature = 4
        }

        /// <summary>Kinds of callback a plugin or script can register for (bits, so a set fits in one value).</summary>
        [Flags]
        public enum HSEvent
        {
            LOG = 0x1,
            STRING_CHANGE = 0x4,
            VALUE_CHANGE = 0x400,
            DEVICE_STATUS_CHANGE = 0x800,
            CONFIG_CHANGE = 0x80,
            SETUP_CHANGE = 0x100,
            GENERIC = 0x8000,
            VALUE_CHANGE_BATCH = 0x10000,
            BACKUP_CHANGE = 0x20000,
            SPEAKER_CONNECT = 0x40000,
            AUDIO = 0x80000
        }

        public enum eDeviceProperty
        {
            AdditionalDisplayData = 1,
            Address,
            Alert,
            Associated_Devices_Add,
            Associated_Devices_Clear,
            Associated_Devices_Remove,
            CanDim,
            ConfPage,
            ConfPageLabel,
            DBButtons,
            DeviceReference,
            DeviceType,
            DeviceType_String,
            Image,
            Image_Large,
            Interface,
            InterfaceInstance,
            Last_Change,
            LinkedDevice,
            Location,
            Location2,
            Misc,
            Misc_Set,
            Name,
            OLD_values,
            PlugExtraData,
            Relationship,
            ScaleText,
            ScriptFunc,
            ScriptName,
            Status_Graphics,
            Status_Support,
            UserAccess,
            UserNote,
            VoiceCommand
        }

        public enum ConfigDevicePostReturn
        {
            DoneAndSave = 1,
            DoneAndCancel = 2,
            DoneAndCancelAndStay = 3,
            CallbackOnce = 4,
            CallbackTimer = 5
        }

        // 0 (a voice trigger's default, which the event page keeps) is a phrase for every listener.
        public enum enumVCMDType
        {
            Internal_HS_Command_Only = 1,
            Phone_Command_Only = 2,
            Inactive = 3
        }

        [Flags]
        public enum eCapabilities
        {
            CA_IO = 0x4,
            CA_Music = 0x20
        }

        public enum eBackupChangeEvent
        {
            started = 1,
            ended = 2
        }

        public enum VRListenMode
        {
            VR_OFF = 0,
            VR_CONTINUOUS = 1,
            VR_ONCED = 2
        }

        public enum DeviceScriptChange
        {
            DevValue = 1,
            DevString = 2,
            Both = 3
        }
    }
}
