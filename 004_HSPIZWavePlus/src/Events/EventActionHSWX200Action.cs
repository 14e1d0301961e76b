/*
 * Applies an HSWX200 event action by writing Z-Wave configuration parameters, either to one device
 * mapping or to every matching switch on a network. Run picks one of three cases from
 * HSWX200ActionType. Two cases write a single parameter, the HVAC indicator color or the status
 * mode. The LED case collects target mappings and passes each to SetHSWX200StatusModeAndBlink,
 * which sets status mode, LED colors and the blink bitmask in that order. It calls
 * IsHSWX200NodeInStatusMode to decide whether status mode can be switched off.
 */
using HomeSeer.PluginSdk.Events;
using HSPI_ZWavePlus.DeviceMappings;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using ZWaveJS.NET.Enums;

namespace HSPI_ZWavePlus.Events
{
	class EventActionHSWX200Action : EventActionBase
	{
		private const int StatusModeParam = 13;
		private const int HvacIndicatorColorParam = 14;
		/// <summary>
		/// The color of LED n is stored in parameter StatusLedBaseParam + n, so LED 3 uses
		/// parameter 23.
		/// </summary>
		private const int StatusLedBaseParam = 20;
		private const int BlinkFrequencyParam = 30;
		/// <summary>
		/// Holds a bitmask where bit n-1 makes LED n blink.
		/// </summary>
		private const int BlinkLedsParam = 31;
		private const int DefaultBlinkFrequency = 5;

		public int HSWX200ActionType { get; set; }
		public int LedNumber { get; set; }
		public int Color { get; set; }
		public int BlinkState { get; set; }
		public int Mode { get; set; }

		/// <summary>
		/// Returns false for an unknown action type or a missing network or device. A DevOrFeatRef
		/// of 0 means every switch on the network identified by HomeId.
		/// </summary>
		public override async Task<bool> Run()
		{
			List<DeviceMapping> allSwitches;
			switch (HSWX200ActionType)
			{
				case (int)Constants.eAction_HSWX200.SetHvacIndicatorColor:

					if (DevOrFeatRef == 0)
					{
						var nwController = _controller.GetNetworkControllerByHomeId(HomeId);
						if (nwController != null)
						{
							foreach (var aSwitch in nwController.DeviceMappingsList)
							{
								if (aSwitch?.ZWaveNode != null && aSwitch.ZWaveNode.IsHSWX200())
								{
									// Each write's result is ignored, so the network-wide case
									// returns true even if some writes fail.
									await aSwitch.SetConfigParameterValue(HvacIndicatorColorParam, Color, 1);
								}
							}
							return true;
						}

						Logger.LogError($"Event Action Error: Event {EventName} cannot run HSWX200 action because the network specified ({HomeId}) was not found.");
					}
					else
					{
						var dev = _controller.GetDeviceMappingByDeviceRef(DevOrFeatRef);
						if (dev != null)
						{
							return await dev.SetConfigParameterValue(HvacIndicatorColorParam, Color, 1);
						}

						Logger.LogError($"Event Action Error: Event {EventName} cannot run HSWX200 action because the device specified ({DevOrFeatRef}) was not found.");
					}
					break;
				case (int)Constants.eAction_HSWX200.LedStatusModeConfig:
					allSwitches = new List<DeviceMapping>();
					if (DevOrFeatRef == 0)
					{
						var nwController = _controller.GetNetworkControllerByHomeId(HomeId);
						if (nwController != null)
						{
							// The list can include mappings that are not HSWX200 switches;
							// SetHSWX200StatusModeAndBlink skips those.
							allSwitches = nwController.DeviceMappingsList;
						}
						else
						{
							Logger.LogError($"Event Action Error: Event {EventName} cannot run HSWX200 action because the network specified ({HomeId}) was not found.");
							return false;
						}
					}
					else
					{
						var dev = _controller.GetDeviceMappingByDeviceRef(DevOrFeatRef);
						if (dev != null)
						{
							allSwitches.Add(dev);
						}
						else
						{
							Logger.LogError($"Event Action Error: Event {EventName} cannot run HSWX200 action because the device specified ({DevOrFeatRef}) was not found.");
							return false;
						}

						if (dev.ZWaveNode.IsHSWS200())
						{
							// On an HSWS200 only LED 1 is handled, so any requested LED is
							// replaced by 1. The property keeps the new value if the same object
							// runs again.
							LedNumber = 1;
						}
					}
					foreach (var deviceMap in allSwitches)
					{
						await SetHSWX200StatusModeAndBlink(deviceMap, LedNumber, Color, BlinkState);
					}
					return true;

				case (int)Constants.eAction_HSWX200.HvacStatusModeConfig:
					if (DevOrFeatRef == 0)
					{
						var nwController = _controller.GetNetworkControllerByHomeId(HomeId);
						if (nwController != null)
						{
							foreach (var aSwitch in nwController.DeviceMappingsList)
							{
								if (aSwitch?.ZWaveNode != null && aSwitch.ZWaveNode.IsHSWX200())
								{
									await aSwitch.SetConfigParameterValue(StatusModeParam, Mode, 1);
								}
							}
							return true;
						}

						Logger.LogError($"Event Action Error: Event {EventName} cannot run HSWX200 action because the network specified ({HomeId}) was not found.");
					}
					else
					{
						var dev = _controller.GetDeviceMappingByDeviceRef(DevOrFeatRef);
						if (dev != null)
						{
							return await dev.SetConfigParameterValue(StatusModeParam, Mode, 1);
						}

						Logger.LogError($"Event Action Error: Event {EventName} cannot run HSWX200 action because the device specified ({DevOrFeatRef}) was not found.");
					}
					break;
			}
			return false;
		}

		/// <summary>
		/// Returns true when any per-LED color parameter is above zero: seven LEDs, or four on an
		/// HSFC200.
		/// </summary>
		private async Task<bool> IsHSWX200NodeInStatusMode(DeviceMapping device)
		{
			var numLeds = 7;
			if (device.ZWaveNode.IsHSFC200())
			{
				numLeds = 4;
			}

			// For an HSFC200 this reads parameters 21 through 24, and for other models 21 through
			// 27.
			for (var i = StatusLedBaseParam + 1; i < (StatusLedBaseParam + 1 + numLeds); i++)
			{
				var val = await device.GetConfigParameterValue(i);
				if (val > 0)
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// An ledNumber of 99 means all LEDs. A color of 0 turns the LED off. Exceptions are logged
		/// and not rethrown, so one failing switch does not stop the caller's loop.
		/// </summary>
		private async Task SetHSWX200StatusModeAndBlink(DeviceMapping device, int ledNumber, int color, int blinkState)
		{
			try
			{
				if (device.ZWaveNode.IsHSWX200())
				{
					// Status mode is enabled before the colors are written. An HSWS200 is only
					// switched when the request targets LED 1 or all LEDs.
					if (color > 0)
					{
						var turnOnStatusMode = false;
						if (device.ZWaveNode.IsHSWS200())
						{
							if (ledNumber == 99 || ledNumber == 1)
							{
								turnOnStatusMode = true;
							}
						}
						else
						{
							turnOnStatusMode = true;
						}
						if (turnOnStatusMode)
						{
							await device.SetConfigParameterValue(StatusModeParam, 1, 1);
						}
					}

					var numLeds = 0;
					if (ledNumber == 99)
					{
						numLeds = 7;
						if (device.ZWaveNode.IsHSWS200())
						{
							numLeds = 1;
						}
						else if (device.ZWaveNode.IsHSFC200())
						{
							numLeds = 4;
						}

						for (var i = 1; i <= numLeds; i++)
						{
							await device.SetConfigParameterValue(StatusLedBaseParam + i, color, 1);
						}
					}
					else
					{
						// On an HSWS200, any LED other than 1 is ignored.
						if (!device.ZWaveNode.IsHSWS200() || ledNumber == 1)
						{
							await device.SetConfigParameterValue(StatusLedBaseParam + ledNumber, color, 1);
						}
					}

					if (color == 0)
					{
						// This runs after the color writes, so the check sees the LED just
						// cleared. Other models keep status mode on while any LED still has a
						// color.
						if (device.ZWaveNode.IsHSWS200() || !await IsHSWX200NodeInStatusMode(device))
						{
							await device.SetConfigParameterValue(StatusModeParam, 0, 1);
						}
					}

					// An HSWS200 stores a blink frequency directly in BlinkLedsParam, not a
					// bitmask.
					if (device.ZWaveNode.IsHSWS200())
					{
						if (ledNumber == 1 || ledNumber == 99)
						{
							if (blinkState == 0)
							{
								await device.SetConfigParameterValue(BlinkLedsParam, 0, 1);
							}
							else
							{
								await device.SetConfigParameterValue(BlinkLedsParam, DefaultBlinkFrequency, 1);
							}
						}
					}
					else
					{
						var blinkLeds = await device.GetConfigParameterValue(BlinkLedsParam);

						// A negative read is treated as no LEDs blinking.
						if (blinkLeds < 0)
						{
							blinkLeds = 0;
						}
						var origBlinkLeds = blinkLeds;
						// Example: with blinkLeds 1 and a blink request for LED 3, OR-ing 4 gives
						// 5. Clearing LED 1 with mask 254 turns 5 into 4. Turning a color off also
						// clears its blink bit.
						switch (ledNumber)
						{
							case 1:
								if (blinkState == 0 || color == 0)
								{
									blinkLeds &= 254;
								}
								else
								{
									blinkLeds |= 1;
								}
								break;
							case 2:
								if (blinkState == 0 || color == 0)
								{
									blinkLeds &= 253;
								}
								else
								{
									blinkLeds |= 2;
								}
								break;
							case 3:
								if (blinkState == 0 || color == 0)
								{
									blinkLeds &= 251;
								}
								else
								{
									blinkLeds |= 4;
								}
								break;
							case 4:
								if (blinkState == 0 || color == 0)
								{
									blinkLeds &= 247;
								}
								else
								{
									blinkLeds |= 8;
								}
								break;
							case 5:
								if (blinkState == 0 || color == 0)
								{
									blinkLeds &= 239;
								}
								else
								{
									blinkLeds |= 16;
								}
								break;
							case 6:
								if (blinkState == 0 || color == 0)
								{
									blinkLeds &= 223;
								}
								else
								{
									blinkLeds |= 32;
								}
								break;
							case 7:
								if (blinkState == 0 || color == 0)
								{
									blinkLeds &= 191;
								}
								else
								{
									blinkLeds |= 64;
								}
								break;
							case 99:
								if (blinkState == 0 || color == 0)
								{
									blinkLeds = 0;
								}
								else
								{
									if (device.ZWaveNode.IsHSFC200())
									{
										blinkLeds = 15;
									}
									else
									{
										blinkLeds = 127;
									}
								}
								break;
						}

						// The parameter is written only if the mask changed, which avoids needless
						// Z-Wave traffic.
						if (blinkLeds != origBlinkLeds)
						{
							if (blinkLeds != 0)
							{
								// Blinking needs a positive frequency, so the default is set when
								// none is configured.
								if (await device.GetConfigParameterValue(BlinkFrequencyParam) <= 0)
								{
									await device.SetConfigParameterValue(BlinkFrequencyParam, DefaultBlinkFrequency, 1);
								}
							}
							await device.SetConfigParameterValue(BlinkLedsParam, blinkLeds, 1);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}
		}
	}
}
