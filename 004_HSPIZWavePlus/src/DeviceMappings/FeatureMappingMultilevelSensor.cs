/*
 * Mirrors each multilevel sensor value of one endpoint as a HomeSeer feature, keyed by the value's
 * property string. The constructor links existing features to properties and records, for each
 * temperature value, whether the device reports Celsius or Fahrenheit. CreateUpdateHsFeatures then
 * creates any missing features and rebuilds a feature's status graphic when it is stale. Value
 * updates pass through ConvertToHSScale, which reconciles the device scale with the global
 * Fahrenheit setting read from settings.ini. Metadata updates refresh the scale flag for a value,
 * and GetValueIdForPolling maps a feature ref back to the value to poll.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System;
using System.Linq;
using System.Reflection;
using ZWaveJS.NET;
using static HSPI_ZWavePlus.ZWave.ZWaveNodeExtensions;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_ZWavePlus.DeviceMappings
{
	class FeatureMappingMultilevelSensor : FeatureMappingBase
	{

		/// <summary>
		/// Maps a property string to its HomeSeer feature ref. It is filled from existing features
		/// in the constructor, then from created or legacy-updated features; a property with no
		/// entry has no feature yet.
		/// </summary>
		Dictionary<string, int> _featRefs;
		/// <summary>
		/// Holds, for each temperature property only, true when the device reports Fahrenheit and
		/// false for Celsius. ConvertToHSScale treats an absent property as needing no conversion.
		/// </summary>
		Dictionary<string, bool> _valueTempScaleF;
		/// <summary>
		/// Holds the global display scale, true for Fahrenheit, and falls back to true when the INI
		/// key is missing. It is re-read whenever a temperature graphic is rebuilt.
		/// </summary>
		bool _globalTempScaleF;

		public FeatureMappingMultilevelSensor(
			HsDevice dev,
			NetworkController network,
			ZWaveNode node,
			Endpoint endpoint,
			CommandClass cc,
			List<ValueID> valueIds
			) : base(network, node, endpoint, cc, valueIds)
		{
			var hsFeatures = FindAllHsFeature(dev);

			_featRefs = new Dictionary<string, int>();

			foreach (var hsFeature in hsFeatures)
			{
				var prop = Utils.GetExtraData(hsFeature, "property");
				// If two features carry the same property, the later one in the list wins.
				_featRefs[prop] = hsFeature.Ref;
			}

			// Get global Temp Scale F setting
			_globalTempScaleF = Convert.ToBoolean(_hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini"));

			// Initialize if value Celsius or Fahrenheit
			_valueTempScaleF = new Dictionary<string, bool>();

			foreach (var vid in _valueIds)
			{
				var property = Convert.ToString(vid.property);

				string unit = "";
				int min = 0;
				int max = 0;
				var sensorType = EMultiLevelSensorType.General_Purpose;
				GetValueMetadata(vid, ref min, ref max, ref unit, ref sensorType);

				if (IsTemperature(sensorType))
				{
					// Any unit containing an uppercase C, such as "°C", counts as Celsius. "°F",
					// or a missing unit that stays "", falls to Fahrenheit.
					if (unit.Contains("C"))
					{
						_valueTempScaleF[property] = false; // Celsius
					}
					else
					{
						_valueTempScaleF[property] = true; // default Fahrenheit
					}
				}
			}
		}

		/// <summary>
		/// Reads the cached metadata for a value and fills the ref arguments. Any exception is
		/// logged and swallowed, so the caller's defaults stay untouched.
		/// </summary>
		private void GetValueMetadata(ValueID vid, ref int min, ref int max, ref string unit, ref EMultiLevelSensorType sensorType)
		{
			try
			{
				var md = _node.GetValueMetadataFromCache(vid, 20);
				GetValueMetadata(md, ref min, ref max, ref unit, ref sensorType);
			}
			catch (Exception e)
			{
				Logger.LogError(e.Message);
				Logger.LogDebug(e.ToString());
			}
		}

		/// <summary>
		/// Overwrites only what the metadata supplies. Min and max change only when both exist and
		/// max &gt; min, so min 0 with max 0 keeps the caller's values. The unit changes only when
		/// non-empty, and the sensor type only when ccSpecific has sensorType, converted through a
		/// byte.
		/// </summary>
		private void GetValueMetadata(ValueMetadata md, ref int min, ref int max, ref string unit, ref EMultiLevelSensorType sensorType)
		{
			if (md != null)
			{
				if (md.max != null && md.min != null)
				{
					if (md.max > md.min)
					{
						min = md.min.Value;
						max = md.max.Value;
					}
				}
				if (!String.IsNullOrEmpty(md.unit))
				{
					unit = md.unit;
				}
				if (md.ccSpecific != null && md.ccSpecific.ContainsKey("sensorType"))
				{
					sensorType = (EMultiLevelSensorType)Convert.ToByte(md.ccSpecific["sensorType"]);
				}
			}
		}

		public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
		{
			foreach (var vid in _valueIds)
			{
				try
				{
					var prop = Convert.ToString(vid.property);
					var name = vid.propertyName.ToTitleCase();

					// These defaults span the whole int range, so a value without usable metadata
					// gets a graphic that matches any reading.
					int min = Int32.MinValue;
					int max = Int32.MaxValue;
					string unit = "";
					var sensorType = EMultiLevelSensorType.General_Purpose;
					GetValueMetadata(vid, ref min, ref max, ref unit, ref sensorType);

					if (_node.IsHSPS100() && sensorType == EMultiLevelSensorType.General_Purpose)
					{
						name = "Distance";
					}

					if (updateLegacyDev)
					{
						var updatedRef = UpdateLegacyHsFeature(dev, name, prop, "", (byte)sensorType);
						if (updatedRef > 0)
						{
							_featRefs[prop] = updatedRef;
						}
					}

					// Creates the feature when no ref is known or HomeSeer no longer has that ref.
					// Its initial value is the cached reading converted to the display scale, or 0
					// when nothing is cached.
					if (!_featRefs.ContainsKey(prop) || !_hs.DoesRefExist(_featRefs[prop]))
					{
						var value = _node.GetValueFromCache<double>(vid).GetValueOrDefault();
						value = ConvertToHSScale(prop, value);
						_featRefs[prop] = CreateHsFeature(dev, name, value, prop);
					}

					var devVer = Utils.GetDeviceVersion(_featRefs[prop]);

					// Rebuilds the graphic only when the feature has no stored version, has an
					// older one than the running assembly, or forceUpdate is set. Clearing first
					// leaves the new graphic as the feature's only one.
					if (devVer == null || devVer < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
					{
						_hs.ClearStatusControlsByRef(_featRefs[prop]);
						_hs.ClearStatusGraphicsByRef(_featRefs[prop]);

						var graphic = new StatusGraphic(GetImage(sensorType), min, max);
						graphic.TargetRange.DecimalPlaces = 1;
						if (IsTemperature(sensorType))
						{
							// Re-reading here lets the suffix follow a changed global setting, and
							// ConvertToHSScale uses this refreshed field from then on.
							_globalTempScaleF = Convert.ToBoolean(_hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", "settings.ini"));
							graphic.TargetRange.Suffix = _globalTempScaleF ? "°F" : "°C";
						}
						else
						{
							graphic.TargetRange.Suffix = unit;
						}
						_hs.AddStatusGraphicToFeature(_featRefs[prop], graphic);

						int subType = 0;
						int function = 0;
						// Only thermostat nodes get non-zero type values, and only for air
						// temperature and relative humidity; every other sensor keeps 0 and 0.
						if (_node.IsThermostat())
						{
							if (sensorType == EMultiLevelSensorType.Air_Temperature)
							{
								subType = 16;
								function = 0;
							}
							else if (sensorType == EMultiLevelSensorType.Relative_Humidity)
							{
								subType = 16;
								function = 5;
							}
						}

						Utils.SetDeviceType(_featRefs[prop], EApiType.Feature, subType, function, "", CommandClassName);
						Utils.SetDeviceVersion(_featRefs[prop], Assembly.GetEntryAssembly().GetName().Version);
					}
				}
				catch (Exception e)
				{
					Logger.LogError(e.Message);
					Logger.LogDebug(e.ToString());
				}
			}
		}

		public override List<int> GetFeatureRefs()
		{
			return _featRefs.Values.ToList();
		}

		/// <summary>
		/// A Fahrenheit device with a Celsius global scale goes through ConvertFtoC, and a Celsius
		/// device with a Fahrenheit global scale goes through ConvertCtoF. Matching scales, or a
		/// property not in the map, return the value unchanged. For example, a Celsius reading of
		/// 21.5 with the global scale set to Fahrenheit is passed to ConvertCtoF with 1 as the
		/// second argument.
		/// </summary>
		private double ConvertToHSScale(string property, double value)
		{
			if (_valueTempScaleF.ContainsKey(property))
			{
				if (_valueTempScaleF[property] && !_globalTempScaleF)
				{
					value = Utils.ConvertFtoC(value, 1);
				}
				else if (!_valueTempScaleF[property] && _globalTempScaleF)
				{
					value = Utils.ConvertCtoF(value, 1);
				}
			}
			return value;
		}

		public override void HandleValueUpdate(ValueAddedOrUpdated vu)
		{
			string prop = Convert.ToString(vu.property);
			if (_featRefs.ContainsKey(prop) && _featRefs[prop] > 0)
			{
				double doubleVal = Convert.ToDouble(vu.NewValue);
				doubleVal = ConvertToHSScale(prop, doubleVal);
				_hs.UpdateFeatureValueByRef(_featRefs[prop], doubleVal);
			}
		}

		public override void HandleMetadataUpdate(MetadataUpdatedArgs mu)
		{
			string prop = Convert.ToString(mu.property);

			string unit = "";
			int min = 0;
			int max = 0;
			var sensorType = EMultiLevelSensorType.General_Purpose;
			GetValueMetadata(mu.metadata, ref min, ref max, ref unit, ref sensorType);

			// Uses the same rule as the constructor. Metadata for a non-temperature type leaves
			// the map unchanged, so a scale flag, once set, is never removed here.
			if (IsTemperature(sensorType))
			{
				if (unit.Contains("C"))
				{
					_valueTempScaleF[prop] = false; // Celsius
				}
				else
				{
					_valueTempScaleF[prop] = true; // default Fahrenheit
				}
			}
		}

		/// <summary>
		/// Searches the map linearly for the ref. The first match yields a ValueID whose property
		/// is the stored string key; no match returns null.
		/// </summary>
		public override ValueID GetValueIdForPolling(int featRef)
		{
			ValueID result = null;
			foreach (var item in _featRefs)
			{
				if (item.Value == featRef)
				{
					return new ValueID()
					{
						commandClass = _cc.id,
						endpoint = _endpoint.index,
						property = item.Key,
					};
				}
			}
			return result;
		}

		/// <summary>
		/// Exactly these five types get scale conversion and a °F or °C suffix.
		/// </summary>
		private bool IsTemperature(EMultiLevelSensorType sensorType)
		{
			switch (sensorType)
			{
				case EMultiLevelSensorType.Air_Temperature:
				case EMultiLevelSensorType.Dew_Point:
				case EMultiLevelSensorType.Water_Temperature:
				case EMultiLevelSensorType.Soil_Temperature:
				case EMultiLevelSensorType.Target_Temperature:
					return true;
			}
			return false;
		}

		/// <summary>
		/// Any type not listed here falls to the no-status image.
		/// </summary>
		private string GetImage(EMultiLevelSensorType sensorType)
		{
			switch (sensorType)
			{
				case EMultiLevelSensorType.Air_Temperature:
				case EMultiLevelSensorType.Dew_Point:
				case EMultiLevelSensorType.Water_Temperature:
				case EMultiLevelSensorType.Soil_Temperature:
				case EMultiLevelSensorType.Target_Temperature:
					return "images/HomeSeer/status/Thermometer-50.png";
				case EMultiLevelSensorType.Luminance:
					return "images/HomeSeer/status/luminance-100.png";
				case EMultiLevelSensorType.Power:
				case EMultiLevelSensorType.Voltage:
				case EMultiLevelSensorType.Current:
				case EMultiLevelSensorType.Electrical_Conductivity:
					return "images/HomeSeer/status/electricity.gif";
				case EMultiLevelSensorType.Relative_Humidity:
				case EMultiLevelSensorType.Rain_Rate:
				case EMultiLevelSensorType.Moisture:
				case EMultiLevelSensorType.Soil_Humidity:
					return "images/HomeSeer/status/water.gif";
				case EMultiLevelSensorType.Carbon_Monoxide_CO_Level:
					return "images/HomeSeer/status/alarmco.png";
				case EMultiLevelSensorType.Ultraviolet:
					return "images/HomeSeer/status/ultraviolet.png";
				default:
					return "images/HomeSeer/status/nostatus.gif";
			}
		}
	}
}
