/*
 * Builds and processes the HomeSeer configuration page for a single Z-Wave device. GetPage
 * assembles up to four view groups: diagnostic links, device-specific parameters, wake-up
 * interval, and generic parameter read/write. Each group comes from a helper that returns null
 * when the group should be left out. OnConfigChange walks the submitted views, decodes each view
 * id back into its target, and applies the new value through the DeviceMapping, blocking on each
 * async call. The text result of a generic read or write is kept in
 * _genericSettingsOperationResult and shown once, the next time the generic group is built.
 */
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HSPI_ZWavePlus.ZWave;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ZWaveJS.NET;
using ZWaveJS.NET.Enums;

namespace HSPI_ZWavePlus.DeviceMappings
{
	internal class DeviceConfigPage
	{
		public const string DeviceConfigPageId = "zwave-dev-config";
		public const string DeviceConfigPageName = "Z-Wave Device Config";
		public const string ErrorLabelId = "zwave-dev-config-error-lbl";

		public const string ConfigSpecificParamsViewGroupId = "zwave-dev-config-specific-params";
		/// <summary>
		/// Each specific-parameter view id is this base plus "-endpoint-property" and, when
		/// present, "-propertyKey". For example, endpoint 0, property 5 and no key gives
		/// "zwave-dev-config-config-specific-param-0-5", which OnConfigChange splits back into its
		/// parts.
		/// </summary>
		public const string ConfigSpecificParamViewBaseId = "zwave-dev-config-config-specific-param";

		public const string ConfigGenericParamsViewGroupId = "zwave-dev-config-generic-params";
		/// <summary>
		/// Every generic view id below, and the generic group id, begins with this string. That is
		/// why OnConfigChange matches any of them with a single StartsWith test.
		/// </summary>
		public const string ConfigGenericParamViewBaseId = "zwave-dev-config-generic-param";
		public const string ConfigGenericParamNumberViewId = "zwave-dev-config-generic-param-number";
		public const string ConfigGenericParamSizeViewId = "zwave-dev-config-generic-param-size";
		public const string ConfigGenericParamFormatViewId = "zwave-dev-config-generic-param-format";
		public const string ConfigGenericParamValueViewId = "zwave-dev-config-generic-param-value";
		public const string ConfigGenericParamReadViewId = "zwave-dev-config-generic-param-read";

		public const string WakeUpIntervalViewId = "zwave-dev-config-wakeup-interval";

		public const string DiagnosticsViewGroupId = "zwave-dev-config-diagnostics";
		public const string DiagnosticsPingViewId = "zwave-dev-config-diagnostics-ping";
		public const string DiagnosticsRebuildRoutesViewId = "zwave-dev-config-diagnostics-rebuild-routes";
		public const string DiagnosticsReinterviewViewId = "zwave-dev-config-diagnostics-reinterview";
		public const string DiagnosticsRemoveFailedNodeViewId = "zwave-dev-config-diagnostics-remove-failed-node";

		/// <summary>
		/// Static, so every page instance shares one controller and one HomeSeer interface, both
		/// fetched the first time the class is used.
		/// </summary>
		private static Controller _controller = Controller.GetInstance();
		private static IHsController _hs = _controller.HS;

		private DeviceMapping _device;
		/// <summary>
		/// Resolved through the device on every access; it is null when _device is null.
		/// </summary>
		private ZWaveNode _node
		{
			get 
			{ 
				return _device?.ZWaveNode; 
			}
		}
		/// <summary>
		/// Written by OnConfigChange and read once by BuildGenericSettingsJuiViews, which clears it
		/// after showing it.
		/// </summary>
		private string _genericSettingsOperationResult;

		public DeviceConfigPage(DeviceMapping device)
		{
			_device = device;
		}

		/// <summary>
		/// The values are the configuration ValueIDs shown in the device-specific group. Groups are
		/// added in a fixed order. If an exception escapes a builder, the groups added so far are
		/// still returned.
		/// </summary>
		public Page GetPage(List<ValueID> values)
		{
			var page = PageFactory.CreateDeviceConfigPage(DeviceConfigPageId, DeviceConfigPageName);

			try
			{
				var diagView = BuildDiagnosticsJuiViews();
				if (diagView != null)
				{
					page.WithView(diagView);
				}

				var specifigSettingsView = BuildSpecificSettingsJuiViews(values);
				if (specifigSettingsView != null)
				{
					page.WithView(specifigSettingsView);
				}

				var wakeUpIntervalView = BuildWakeUpSettingsJuiViews();
				if (wakeUpIntervalView != null)
				{
					page.WithView(wakeUpIntervalView);
				}

				var genericSettingsView = BuildGenericSettingsJuiViews();
				if (genericSettingsView != null)
				{
					page.WithView(genericSettingsView);
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogDebug(ex.ToString());
			}

			return page.Page;
		}

		/// <summary>
		/// Always returns true. Each view has its own try, so one bad value is logged and the
		/// remaining views are still processed.
		/// </summary>
		public bool OnConfigChange(Page updatedPage)
		{
			try
			{
				bool doneGenericSettings = false;

				foreach (var view in updatedPage.Views)
				{
					try
					{

						if (view.Id == WakeUpIntervalViewId)
						{
							TimeSpan newTimeSpan = ((TimeSpanView)view).Value;
							// Convert.ToInt32 rounds the total seconds to the nearest whole
							// number; for example, 1 h 30 min becomes 5400.
							int newtimeInterval = Convert.ToInt32(newTimeSpan.TotalSeconds);
							_device.SetWakeUpIntervalValue(newtimeInterval);
						}

						else if (view.Id.StartsWith(ConfigSpecificParamViewBaseId))
						{
							// Drops the base and the hyphen after it, leaving
							// "endpoint-property[-propertyKey]"; for example, "0-5" splits into
							// ["0","5"].
							var parts = view.Id.Substring(ConfigSpecificParamViewBaseId.Length + 1).Split('-');
							if (parts.Length < 2)
							{
								Logger.LogError("Bad View ID for device parameter value: " + view.Id);
							}
							else
							{
								ValueID vid = new ValueID();
								vid.commandClass = (int)ECommandClass.CONFIGURATION;
								vid.endpoint = Convert.ToInt32(parts[0]);
								vid.property = Convert.ToInt32(parts[1]);
								// A third part is present only when the view was built from a
								// value that had a propertyKey.
								if (parts.Length > 2)
								{
									vid.propertyKey = Convert.ToInt32(parts[2]);
								}

								long newValue = Convert.ToInt64(view.GetStringValue());
								// Blocks until the async set finishes, so a failure surfaces here
								// and is caught by the per-view handler.
								Task.Run(async () => await _device.SetValue(vid, newValue)).GetAwaiter().GetResult();
							}
						}

						else if (view.Id.StartsWith(ConfigGenericParamViewBaseId))
						{
							// Several generic views can change in one submission, and each of them
							// passes the StartsWith test above. This flag stops the single read or
							// write from running more than once.
							if (doneGenericSettings == true)
								continue;

							byte paramNumber = 0;
							bool readToggle = false;
							// Without the toggle view the operation defaults to a write.
							if (updatedPage.ContainsViewWithId(ConfigGenericParamReadViewId))
							{
								var readView = updatedPage.GetViewById(ConfigGenericParamReadViewId);
								if (readView != null)
								{
									readToggle = Convert.ToBoolean(readView.GetStringValue());
								}
							}

							var paramNumberView = updatedPage.GetViewById(ConfigGenericParamNumberViewId);
							// The options are the strings "0" to "255" in order, which matches the
							// byte range here. A missing view or a value out of range throws and
							// is logged by the per-view catch.
							paramNumber = Convert.ToByte(paramNumberView.GetStringValue());
							if (readToggle == true)
							{
								// A null result means the read did not produce a value, and the
								// message says so.
								int? paramValue = Task.Run(async () => await _device.PollConfigParameterValue(paramNumber)).GetAwaiter().GetResult();
								if (paramValue.HasValue == true)
								{
									_genericSettingsOperationResult = string.Format("Parameter {0} is set to {1}", paramNumber, paramValue);
								}
								else
								{
									_genericSettingsOperationResult = string.Format("Failed to get parameter {0} value.", paramNumber);
								}
							}

							else
							{
								var paramValueView = updatedPage.GetViewById(ConfigGenericParamValueViewId);
								var paramSizeView = updatedPage.GetViewById(ConfigGenericParamSizeViewId);
								var paramFormatView = updatedPage.GetViewById(ConfigGenericParamFormatViewId);

								// An unsigned 4-byte value above the Int32 maximum is sent as the same
								// 4 bytes in signed form.
								long value = Convert.ToInt64(paramValueView.GetStringValue());
								// For example, 3000000000 becomes -1294967296, with the same bit
								// pattern. A value above UInt32.MaxValue makes Convert.ToUInt32
								// throw, and the per-view catch handles it.
								int paramValue = value > int.MaxValue ? unchecked((int)Convert.ToUInt32(value)) : Convert.ToInt32(value);
								int paramSize = Convert.ToInt32(paramSizeView.GetStringValue());
								// When the value was reinterpreted above, the format is forced to
								// signed so that it matches the sign the converted value now
								// carries. Otherwise the format the user chose is used.
								ConfigValueFormat paramFormat = value > int.MaxValue ? ConfigValueFormat.SignedInteger : (ConfigValueFormat)Convert.ToInt32(paramFormatView.GetStringValue());

								if (Task.Run(async () => await _device.SetRawConfigParameterValue(paramNumber, paramValue, paramSize, paramFormat)).GetAwaiter().GetResult() == true)
								{
									_genericSettingsOperationResult = string.Format("Parameter {0} has successfully been set to {1}", paramNumber, value);
									// Reads the parameter back after a successful write; the
									// returned value is not used here.
									Task.Run(async () => await _device.PollConfigParameterValue(paramNumber)).GetAwaiter().GetResult();
								}
								else
								{
									_genericSettingsOperationResult = string.Format("Failed to set parameter {0} to {1}.", paramNumber, value);
								}
							}

							doneGenericSettings = true;
						}


					}
					catch (Exception ex)
					{
						Logger.LogError("Failed to set or get device parameter value " + view.Id + ": " + ex.Message);
						Logger.LogTrace(ex.ToString());
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}

			return true;
		}

		/// <summary>
		/// Returns null when there are no values. A value is skipped when it has no cached
		/// metadata, or when it allows no manual entry and has no states. Views are laid out two
		/// per row.
		/// </summary>
		private GridView BuildSpecificSettingsJuiViews(List<ValueID> values)
		{
			GridView page = null;

			try
			{
				if (values != null && values.Count > 0)
				{

					GridRow gridRow = new GridRow()
					{
						VerticalAlignment = EVerticalAlignment.Middle,
						HorizontalAlignment = EHorizontalAlignment.Left
					};
					int valuesView = 0;

					page = new GridView(ConfigSpecificParamsViewGroupId, "<b>Device Specific Configuration Parameters</b>");

					foreach (ValueID value in values)
					{
						AbstractView view = null;
						var metadata = ZWaveNodeExtensions.GetValueMetadataFromCache(_node, value, 2);
						if (metadata != null)
						{
							// Null when the cache has no current value; the view then starts empty
							// or unselected.
							var currentValue = _node.GetValueFromCache<int>(value, 2);
							string id = string.Format("{0}-{1}-{2}", ConfigSpecificParamViewBaseId, value.endpoint, value.property);
							if (value.propertyKey != null)
							{
								id += string.Format("-{0}", value.propertyKey);
							}

							// Manual entry takes priority over a states list, so such a value
							// always gets a free numeric input.
							if (metadata.allowManualEntry == true)
							{
								view = new InputView(id, metadata.label, currentValue?.ToString() ?? "", EInputType.Number);
							}
							else if (metadata.states != null && metadata.states.Count > 0)
							{
								// This is the position of the current value among the state keys,
								// compared as strings. It stays -1, meaning no selection, when the
								// current value is null or not among the keys.
								int currentValueIndex = -1;
								if (currentValue != null)
								{
									int ii = 0;
									foreach (var key in metadata.states.Keys)
									{
										if (key == currentValue.ToString())
										{
											currentValueIndex = ii;
											break;
										}
										ii++;
									}
								}

								// Submitting the option key rather than its label gives
								// OnConfigChange the numeric state value, which it passes to
								// Convert.ToInt64.
								view = new SelectListView(id, metadata.label, metadata.states.Values.ToList(), metadata.states.Keys.ToList(), ESelectListType.DropDown, currentValueIndex)
								{
									UseOptionKeyAsSelectionValue = true
								};
							}

							if (view != null)
							{
								// With a unit, the input narrows from twelve to nine columns so
								// that a three-column unit label fits beside it on the same row.
								if (string.IsNullOrEmpty(metadata.unit))
								{
									gridRow.AddItem(view, EColSize.Twelve, EColSize.None, EColSize.Six, EColSize.None, EColSize.None);
								}
								else
								{
									gridRow.AddItem(view, EColSize.Nine, EColSize.None, EColSize.Four, EColSize.None, EColSize.None);
									gridRow.AddItem(new LabelView(view.Id + ".unit", "", metadata.unit), EColSize.Three, EColSize.None, EColSize.Two, EColSize.None, EColSize.None);
								}

								valuesView++;
								if (valuesView == 2)
								{
									page.AddRow(gridRow);
									gridRow = new GridRow()
									{
										VerticalAlignment = EVerticalAlignment.Middle,
										HorizontalAlignment = EHorizontalAlignment.Left
									};
									valuesView = 0;
								}
							}

						}
					}

					// Adds the last row when an odd number of views left it half full.
					if (gridRow.Views.Count > 0)
					{
						page.AddRow(gridRow);
					}
				}

			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}

			return page;
		}

		/// <summary>
		/// Built only when the device supports the Configuration command class. There is no local
		/// try, so exceptions reach GetPage's handler.
		/// </summary>
		private GridView BuildGenericSettingsJuiViews()
		{
			GridView page = null;

			if (_device.SupportsCC(ECommandClass.CONFIGURATION))
			{
				page = new GridView(ConfigGenericParamsViewGroupId, "<b>Generic Configuration Parameters</b>");
				page.AddView(new LabelView("zwave-dev-config-generic-params-help", "", "Use the following settings to manually write or read device parameters. Consult the device documentation for instructions."));

				GridRow gridRow = new GridRow()
				{
					VerticalAlignment = EVerticalAlignment.Middle,
					HorizontalAlignment = EHorizontalAlignment.Left
				};

				var paramNumbersMap = new List<string>();
				for (int ii = 0; ii <= 255; ii++)
					paramNumbersMap.Add(ii.ToString());

				gridRow.AddItem(new SelectListView(ConfigGenericParamNumberViewId, "Parameter Number", paramNumbersMap, ESelectListType.DropDown, -1), EColSize.Thirteen);

				// The keys "1" to "4" are what gets submitted, because of
				// UseOptionKeyAsSelectionValue. OnConfigChange reads them as the parameter size in
				// bytes.
				var paramSizeMap = new Dictionary<string, string>
				{
					{ "1", "1 Byte" },
					{ "2", "2 Bytes" },
					{ "3", "3 Bytes" },
					{ "4", "4 Bytes" }
				};

				var paramSizeView = new SelectListView(ConfigGenericParamSizeViewId, "Value Size", paramSizeMap.Values.ToList(), paramSizeMap.Keys.ToList(), ESelectListType.DropDown, -1);
				paramSizeView.UseOptionKeyAsSelectionValue = true;
				gridRow.AddItem(paramSizeView, EColSize.Thirteen);

				// Keys are the enum values as integers, which OnConfigChange casts back to
				// ConfigValueFormat.
				var paramFormatMap = new Dictionary<string, string>
				{
					{ ((int)ConfigValueFormat.SignedInteger).ToString(), "Signed Integer" },
					{ ((int)ConfigValueFormat.UnsignedInteger).ToString(), "Unsigned Integer" }
				};

				var paramFormatView = new SelectListView(ConfigGenericParamFormatViewId, "Value Format", paramFormatMap.Values.ToList(), paramFormatMap.Keys.ToList(), ESelectListType.DropDown, -1);
				paramFormatView.UseOptionKeyAsSelectionValue = true;
				gridRow.AddItem(paramFormatView, EColSize.Thirteen);

				gridRow.AddItem(new InputView(ConfigGenericParamValueViewId, "Value", EInputType.Number), EColSize.Thirteen);
				gridRow.AddItem(new ToggleView(ConfigGenericParamReadViewId, "Read Value", false), EColSize.Thirteen);

				page.AddRow(gridRow);
				// The previous operation's result is shown once and then cleared, so later builds
				// show no stale message.
				if (string.IsNullOrEmpty(_genericSettingsOperationResult) == false)
				{
					page.AddView(new LabelView("zwave-dev-config-generic-params-result", "", _genericSettingsOperationResult));
					_genericSettingsOperationResult = "";
				}
			}

			return page;
		}

		/// <summary>
		/// Returns null when the device lacks the Wake Up command class. Otherwise it returns a
		/// time-span view prefilled from the stored interval in seconds, or left empty when no
		/// interval is known.
		/// </summary>
		private AbstractView BuildWakeUpSettingsJuiViews()
		{
			AbstractView ret = null;

			try
			{
				if (_device.SupportsCC(ECommandClass.WAKE_UP))
				{
					var value = _device.GetWakeUpIntervalValue();
					string label = "<b>Wake-up interval</b>";
				
					if (value.HasValue)
					{
						// For example, 5400 seconds becomes 1:30:00.
						var initVal = new TimeSpan(0, 0, value.Value);
						ret = new TimeSpanView(WakeUpIntervalViewId, label, initVal);
					}
					else 
					{
						ret = new TimeSpanView(WakeUpIntervalViewId, label);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}

			return ret;
		}

		/// <summary>
		/// Four buttons lead to the same diagnostics page, which differs only in its function query
		/// value. The home id and node id in the link identify the target node. If building the
		/// links throws, the error is logged and null is returned, so the group is left out.
		/// </summary>
		private AbstractView BuildDiagnosticsJuiViews()
		{
			GridView page = null;

			try
			{
				GridRow gridRow = new GridRow();
				gridRow.AddItem(new NavigateButtonView(DiagnosticsPingViewId, "Ping Node", $"/ZWavePlus/device-diag.html?homeid={_device.ZWaveHomeIdAsHex}&nodeid={_node.id}&function=ping"), EColSize.Thirteen);
				gridRow.AddItem(new NavigateButtonView(DiagnosticsRebuildRoutesViewId, "Rebuild Routes", $"/ZWavePlus/device-diag.html?homeid={_device.ZWaveHomeIdAsHex}&nodeid={_node.id}&function=rebuild-routes"), EColSize.Thirteen);
				gridRow.AddItem(new NavigateButtonView(DiagnosticsReinterviewViewId, "Re-interview Node", $"/ZWavePlus/device-diag.html?homeid={_device.ZWaveHomeIdAsHex}&nodeid={_node.id}&function=reinterview"), EColSize.Thirteen);
				gridRow.AddItem(new NavigateButtonView(DiagnosticsRemoveFailedNodeViewId, "Remove Failed Node", $"/ZWavePlus/device-diag.html?homeid={_device.ZWaveHomeIdAsHex}&nodeid={_node.id}&function=remove-failed-node"), EColSize.Thirteen);

				page = new GridView(DiagnosticsViewGroupId, "<b>Diagnostics</b>");
				page.AddRow(gridRow);
			}
			catch (Exception ex)
			{
				Logger.LogError(ex.Message);
				Logger.LogTrace(ex.ToString());
			}

			return page;
		}
	}
}
