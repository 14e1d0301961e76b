/*
 * Represents a multilevel switch endpoint, shown as a light, fan or window covering, as one
 * HomeSeer feature tied to the currentValue property. CreateUpdateHsFeatures creates that feature
 * if needed. When the feature's version is stale, it rebuilds the buttons, a 1 to 98 slider and
 * status graphics chosen by device kind. Control values take two routes: GetCommandValue turns 0
 * to 99 into a targetValue write and 255 into restorePrevious, while HandleControlRequest handles
 * 1255 by invoking stopLevelChange. Reports of currentValue are written to the feature without
 * conversion.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System;
using System.Reflection;
using ZWaveJS.NET;
using static HSPI_ZWavePlus.ZWave.ZWaveNodeExtensions;
using NLog;
using System.Threading.Tasks;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_ZWavePlus.DeviceMappings
{
	class FeatureMappingMultilevelSwitch : FeatureMappingBase
	{
		/// <summary>
		/// On the level scale, 0 is off and 99 is fully on; 1 to 98 are partial levels, which the
		/// slider covers.
		/// </summary>
		private const int VALUE_OFF = 0;
		private const int VALUE_ON = 99;
		/// <summary>
		/// This control value asks the device to restore its previous level instead of setting a
		/// level.
		/// </summary>
		private const int CTRL_VALUE_LAST = 255;
		/// <summary>
		/// Lies outside every level range, so only HandleControlRequest's stop branch acts on it.
		/// </summary>
		private const int CTRL_VALUE_STOP = 1255;

		private const string PROPERTY_EVENT_VALUE = "event";
		private const string PROPERTY_CURRENT_VALUE = "currentValue";
		private const string PROPERTY_TARGET_VALUE = "targetValue";
		private const string PROPERTY_DURATION = "duration";
		private const string PROPERTY_RESTORE_PREVIOUS = "restorePrevious";

		/// <summary>
		/// Holds the ref of the currentValue feature. A value of 0 means there is none, which
		/// CreateUpdateHsFeatures treats as needing creation.
		/// </summary>
		private int _featRef;

		public FeatureMappingMultilevelSwitch(
			HsDevice dev,
			NetworkController network,
			ZWaveNode node,
			Endpoint endpoint,
			CommandClass cc,
			List<ValueID> valueIds
			) : base(network, node, endpoint, cc, valueIds)
		{
			var hsFeature = FindHsFeature(dev, PROPERTY_CURRENT_VALUE);
			// If no matching feature exists, the ref is left at 0.
			_featRef = hsFeature?.Ref ?? 0;
		}

		public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
		{
			try
			{
				// The fan check comes first, so a node that passes both checks is named Fan Speed.
				string name = IsFan() ? "Fan Speed" : (IsWindowCovering() ? "Window Covering" : "Light");

				if (updateLegacyDev)
				{
					var updatedRef = UpdateLegacyHsFeature(dev, name, PROPERTY_CURRENT_VALUE, "");
					if (updatedRef > 0)
					{
						_featRef = updatedRef;
					}
				}

				// Also recreates the feature when the stored ref no longer exists in HomeSeer; a
				// new feature starts at off.
				if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
				{
					_featRef = CreateHsFeature(dev, name, VALUE_OFF, PROPERTY_CURRENT_VALUE);
				}

				var devVer = Utils.GetDeviceVersion(_featRef);

				// Rebuilds the controls and graphics only when the version is missing or older
				// than the running assembly, or when forceUpdate is set. Clearing first makes the
				// additions below the complete set.
				if (devVer == null || devVer < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
				{
					_hs.ClearStatusControlsByRef(_featRef);
					_hs.ClearStatusGraphicsByRef(_featRef);

					string labelOn = IsWindowCovering() ? "Open" : "On";
					string labelOff = IsWindowCovering() ? "Close" : "Off";

					StatusControl status = new StatusControl(EControlType.Button);
					status.Label = labelOff;
					status.TargetValue = VALUE_OFF;
					status.ControlUse = EControlUse.Off;
					_hs.AddStatusControlToFeature(_featRef, status);

					status = new StatusControl(EControlType.Button);
					status.Label = labelOn;
					status.TargetValue = VALUE_ON;
					status.ControlUse = EControlUse.On;
					_hs.AddStatusControlToFeature(_featRef, status);

					// Fans get no Last button. Only window coverings get Stop, whose value 1255 is
					// routed through HandleControlRequest.
					if (!IsFan())
					{
						status = new StatusControl(EControlType.Button);
						status.Label = "Last";
						status.TargetValue = CTRL_VALUE_LAST;
						status.ControlUse = EControlUse.OnAlternate;
						_hs.AddStatusControlToFeature(_featRef, status);
					}

					if (IsWindowCovering())
					{
						status = new StatusControl(EControlType.Button);
						status.Label = "Stop";
						status.TargetValue = CTRL_VALUE_STOP;
						_hs.AddStatusControlToFeature(_featRef, status);
					}

					// The slider covers 1 to 98, leaving 0 and 99 to the Off and On buttons.
					var valueRange = new ValueRange(VALUE_OFF + 1, VALUE_ON - 1);
					valueRange.Prefix = IsFan() || IsWindowCovering() ? "" : "Dim ";
					valueRange.Suffix = "%";

					status = new StatusControl(EControlType.ValueRangeSlider);
					status.IsRange = true;
					status.TargetRange = valueRange;
					status.ControlUse = IsFan() ? EControlUse.DimFan : EControlUse.Dim;
					_hs.AddStatusControlToFeature(_featRef, status);

					if (_node.IsHSFC200())
					{
						// Fetches config parameter 5 by blocking on the async call. If that call
						// throws, control jumps to the catch below and the version stamp is
						// skipped, so a later call rebuilds again.
						var numSpeeds = Task.Run<int>(async () =>
						{
							return await DeviceMapping.GetConfigParameterValue(5);
						}).GetAwaiter().GetResult();

						var graphic = new StatusGraphic("images/HomeSeer/status/fan-state-off.png", VALUE_OFF, labelOff);
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						// A parameter value of 1 gives four bands (1–24, 25–49, 50–74, 75–99), and
						// any other value gives three (1–33, 34–66, 67–99). Level 99 falls in the
						// top band, so this path adds no separate On graphic.
						if (numSpeeds == 1)
						{
							graphic = new StatusGraphic("images/HomeSeer/status/fan1.png", 1, 24);
							graphic.TargetRange.Suffix = "%";
							_hs.AddStatusGraphicToFeature(_featRef, graphic);

							graphic = new StatusGraphic("images/HomeSeer/status/fan2.png", 25, 49);
							graphic.TargetRange.Suffix = "%";
							_hs.AddStatusGraphicToFeature(_featRef, graphic);

							graphic = new StatusGraphic("images/HomeSeer/status/fan3.png", 50, 74);
							graphic.TargetRange.Suffix = "%";
							_hs.AddStatusGraphicToFeature(_featRef, graphic);

							graphic = new StatusGraphic("images/HomeSeer/status/fan4.png", 75, 99);
							graphic.TargetRange.Suffix = "%";
							_hs.AddStatusGraphicToFeature(_featRef, graphic);
						}
						else
						{
							graphic = new StatusGraphic("images/HomeSeer/status/fan1.png", 1, 33);
							graphic.TargetRange.Suffix = "%";
							_hs.AddStatusGraphicToFeature(_featRef, graphic);

							graphic = new StatusGraphic("images/HomeSeer/status/fan2.png", 34, 66);
							graphic.TargetRange.Suffix = "%";
							_hs.AddStatusGraphicToFeature(_featRef, graphic);

							graphic = new StatusGraphic("images/HomeSeer/status/fan3.png", 67, 99);
							graphic.TargetRange.Suffix = "%";
							_hs.AddStatusGraphicToFeature(_featRef, graphic);
						}
					}
					else if (IsFan())
					{
						var graphic = new StatusGraphic("images/HomeSeer/status/fan-state-off.png", VALUE_OFF, labelOff);
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						// Every partial level from 1 to 98 shows the low-speed image.
						graphic = new StatusGraphic("images/HomeSeer/status/fan-state-low.png", VALUE_OFF + 1, VALUE_ON - 1);
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/fan-state-on.png", VALUE_ON, labelOn);
						_hs.AddStatusGraphicToFeature(_featRef, graphic);
					}
					else if (IsWindowCovering())
					{
						var graphic = new StatusGraphic("images/HomeSeer/status/Shades-Closed.png", VALUE_OFF, "Closed");
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/Shades-Partially-Open.png", VALUE_OFF + 1, VALUE_ON - 1);
						graphic.TargetRange.Prefix = "Partially Open ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/Shades-Open.png", VALUE_ON, "Open");
						_hs.AddStatusGraphicToFeature(_featRef, graphic);
					}
					else
					{
						var graphic = new StatusGraphic("images/HomeSeer/status/off.gif", VALUE_OFF, labelOff);
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						// Bands end at x.99999999, so fractional levels between whole numbers
						// still land in a band. For example, 42 or 45.5 both use dim-40.gif, in
						// the 36 to 45.99999999 band.
						graphic = new StatusGraphic("images/HomeSeer/status/dim-00.gif", VALUE_OFF + 1, 5.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-10.gif", 6, 15.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-20.gif", 16, 25.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-30.gif", 26, 35.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-40.gif", 36, 45.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-50.gif", 46, 55.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-60.gif", 56, 65.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-70.gif", 66, 75.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-80.gif", 76, 85.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/dim-90.gif", 86, 95.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						// Levels 96 to 98 already use the on image but keep the Dim label; only
						// exactly 99 reads as On.
						graphic = new StatusGraphic("images/HomeSeer/status/on.gif", 96, 98.99999999);
						graphic.TargetRange.Prefix = "Dim ";
						graphic.TargetRange.Suffix = "%";
						_hs.AddStatusGraphicToFeature(_featRef, graphic);

						graphic = new StatusGraphic("images/HomeSeer/status/on.gif", VALUE_ON, labelOn);
						_hs.AddStatusGraphicToFeature(_featRef, graphic);
					}

					_hs.UpdatePropertyByRef(_featRef, EProperty.FeatureDisplayType, EFeatureDisplayType.Important);

					// Multilevel switches keep subtype and function at 0 whatever their kind.
					int subType = 0;
					int function = 0;
					Utils.SetDeviceType(_featRef, EApiType.Feature, subType, function, "", CommandClassName);
					Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
				}
			}
			catch (Exception e)
			{
				Logger.LogError(e.Message);
				Logger.LogDebug(e.ToString());
			}
		}

		public override List<int> GetFeatureRefs()
		{
			var result = new List<int>();
			// Returns an empty list while no feature exists.
			if (_featRef > 0)
			{
				result.Add(_featRef);
			}
			return result;
		}

		public override void HandleValueUpdate(ValueAddedOrUpdated vu)
		{
			// Only currentValue drives the feature; targetValue, duration and other reports are
			// ignored. The 0 to 99 level is stored as it arrives.
			if (_featRef > 0 && Convert.ToString(vu.property) == PROPERTY_CURRENT_VALUE)
			{
				var doubleVal = Convert.ToDouble(vu.NewValue);
				_hs.UpdateFeatureValueByRef(_featRef, doubleVal);
			}
		}

		/// <summary>
		/// Returns null for values that are handled elsewhere or unknown, such as 1255 (stop) or
		/// 100 to 254.
		/// </summary>
		public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
		{
			if (cc.ControlValue == CTRL_VALUE_LAST)
			{
				ValueID vid = new ValueID();
				vid.property = PROPERTY_RESTORE_PREVIOUS;
				vid.endpoint = _endpoint.index;
				vid.commandClass = _cc.id;
				// restorePrevious is written as the boolean true, not as a level.
				object val = true;
				return Tuple.Create(vid, val);
			}
			else if (cc.ControlValue >= VALUE_OFF && cc.ControlValue <= VALUE_ON)
			{
				ValueID vid = new ValueID();
				vid.property = PROPERTY_TARGET_VALUE;
				vid.endpoint = _endpoint.index;
				vid.commandClass = _cc.id;
				// Passes the control value through boxed as it is; for example, a slider set to 50
				// writes targetValue 50.
				return Tuple.Create(vid, (object)cc.ControlValue);
			}
			return null;
		}

		/// <summary>
		/// Only the stop value acts here, and any other control value returns without doing
		/// anything. A failed stop is logged, not thrown.
		/// </summary>
		public override async Task HandleControlRequest(ControlEvent cc)
		{
			if (cc.ControlValue == CTRL_VALUE_STOP)
			{
				Logger.LogDebug($"{DeviceMapping.FullName}: Stopping level change");
				var result = await _node.InvokeCCAPI(_cc.id, "stopLevelChange").WaitCmdAsync(DeviceMapping.DefaultTimeoutForNodeCmd);
				if (!result.Success)
				{
					Logger.LogError($"{DeviceMapping.FullName}: Failed stopping level change: {result.Message}");
				}
				return;
			}
		}

		public override ValueID GetValueIdForPolling(int featRef)
		{
			// Only the currentValue feature can be polled; any other ref gets null.
			if (featRef == _featRef)
			{
				return new ValueID()
				{
					commandClass = _cc.id,
					endpoint = _endpoint.index,
					property = PROPERTY_CURRENT_VALUE,
				};
			}
			return null;
		}

		private bool IsFan()
		{
			// Null-conditional access makes a missing device class count as not a fan, unless the
			// node passes the IsHSFC200 check.
			return _node.IsHSFC200() || _node.deviceClass?.specific?.key == (int)EMultiLevelSwitchSpecificDeviceClass.FanSwitch;
		}

		private bool IsWindowCovering()
		{
			// Compares the specific class key with four enum values; a missing device class yields
			// false.
			return _node.deviceClass?.specific?.key == (int)EGenericDeviceClass.WindowCovering
				|| _node.deviceClass?.specific?.key == (int)EMultiLevelSwitchSpecificDeviceClass.MotorControlClassA
				|| _node.deviceClass?.specific?.key == (int)EMultiLevelSwitchSpecificDeviceClass.MotorControlClassB
				|| _node.deviceClass?.specific?.key == (int)EMultiLevelSwitchSpecificDeviceClass.MotorControlClassC;
		}
	}
}
