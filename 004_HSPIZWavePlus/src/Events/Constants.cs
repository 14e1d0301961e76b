namespace HSPI_ZWavePlus.Events
{
	internal static class Constants
	{
		/// <summary>
		/// The HSWX200 LED actions, numbered as the action page stores them (0, 1 and 2).
		/// </summary>
		public enum eAction_HSWX200
		{
			SetHvacIndicatorColor = 0,
			LedStatusModeConfig = 1,
			HvacStatusModeConfig = 2
		}
	}
}
