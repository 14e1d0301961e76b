/*
 * Numeric codes for the plugin's event action types; the codes must stay fixed, since they
 * identify an action type by number.
 */
using System;

namespace HSPI_ZWavePlus.Events
{
    [Serializable]
    public enum EEventActionType : int
    {
        ZW_All_On = 1,
        ZW_All_Off = 2,
        ZW_Scene_On = 3,
        ZW_Scene_Off = 4,
        ZW_Protection = 5,
        ZW_PollNode = 6,
        ZW_Reset_Meter = 7,
        ZW_Set_Meter_Rate = 8,
        ZW_Set_User_Code = 9,
        ZW_Remove_User_Code = 10,
        ZW_Suspend_Polling = 11,
        ZW_Resume_Polling = 12,
        /// <summary>
        /// No member has the value 13.
        /// </summary>
        ZW_Set_Configuration = 14,
        ZW_Send_Infrared = 15,
        ZW_HSWX200_Actions = 16,
        ZW_LED_On = 100,
        /// <summary>
        /// Implicitly 101, and the next two are 102 and 103.
        /// </summary>
        ZW_LED_Off,
        ZW_Panic_Mode_On,
        ZW_Panic_Mode_Off
    }
}
