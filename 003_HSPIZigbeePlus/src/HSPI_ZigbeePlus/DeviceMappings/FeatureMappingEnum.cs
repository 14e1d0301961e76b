/*
 * Maps a Zigbee2MQTT enum expose onto one HomeSeer feature whose value is the index of the current
 * entry in the expose's value list. Setup builds a button and a status graphic for each entry,
 * each tied to that entry's index, and gives thermostat mode buttons their thermostat control uses
 * and device type. UpdateFeatureValues turns an incoming string into its index and GetCommand
 * turns a control value back into the string, so both depend on the list keeping the order it had
 * at setup. Two private checks on the climate parent decide control uses, images and device types.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZigbeePlus.Util;
using System;
using System.Linq;
using System.Reflection;
using Utils = HSPI_ZigbeePlus.Util.Utils;
using Zigbee2MqttNet.Models.Devices.Exposes;

namespace HSPI_ZigbeePlus.DeviceMappings
{
    internal class FeatureMappingEnum : FeatureMappingBase
    {
        /// <summary>
        /// HomeSeer feature reference; it is 0 until a feature is found or created, and value
        /// updates are skipped while it is 0.
        /// </summary>
        private int _featRef;

        private ExposeEnum _exposeEnum
        {
            get { return _expose as ExposeEnum; }
        }

        public FeatureMappingEnum(HsDevice dev, string ieeeAddress, ExposeEnum expose, ExposeSpecific specificParent,
            ExposeComposite compositeParent) : base(ieeeAddress, expose, specificParent, compositeParent)
        {
            // Reuses a feature already stored for this expose; 0 when none exists.
            _featRef = FindHsFeature(dev)?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    // Starts at -1, which matches no index, so the feature shows no entry until
                    // the first update.
                    _featRef = CreateHsFeature(dev, -1);
                }

                var deviceVersion = Utils.GetDeviceVersion(_featRef);
                // Buttons and graphics are rebuilt only when the stored version is missing or
                // older than the running assembly, or when forceUpdate is set.
                if (deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly().GetName().Version ||
                    forceUpdate)
                {
                    // Update Features
                    _hs.ClearStatusControlsByRef(_featRef);
                    // Clearing both lists first keeps a rebuild from adding duplicate controls and
                    // graphics.
                    _hs.ClearStatusGraphicsByRef(_featRef);

                    StatusGraphic g;
                    StatusControl sc;

                    // With no value list, no buttons or graphics are added, but the display and
                    // type settings below still run.
                    if (_exposeEnum.Values != null)
                    {
                        for (var i = 0; i < _exposeEnum.Values.Count; i++)
                        {
                            // The title-cased text is used only for labels; the raw value is kept
                            // for control uses and images.
                            var enumValue = Utils.SnakeCaseToTitleCase(_exposeEnum.Values[i]);
                            if (_expose.IsWritable())
                            {
                                sc = new StatusControl(EControlType.Button);
                                sc.Label = enumValue;
                                // The index is the HomeSeer value, so for values off, heat and
                                // cool the heat button sends 1.
                                sc.TargetValue = i;

                                // Only off, heat, cool and auto get a thermostat control use; any
                                // other mode keeps the button's default.
                                if (IsThermostatMode())
                                {
                                    if (_exposeEnum.Values[i] == "off")
                                    {
                                        sc.ControlUse = EControlUse.ThermModeOff;
                                    }
                                    else if (_exposeEnum.Values[i] == "heat")
                                    {
                                        sc.ControlUse = EControlUse.ThermModeHeat;
                                    }
                                    else if (_exposeEnum.Values[i] == "cool")
                                    {
                                        sc.ControlUse = EControlUse.ThermModeCool;
                                    }
                                    else if (_exposeEnum.Values[i] == "auto")
                                    {
                                        sc.ControlUse = EControlUse.ThermModeAuto;
                                    }
                                }

                                _hs.AddStatusControlToFeature(_featRef, sc);
                            }

                            if (_expose.IsPublished())
                            {
                                // Each graphic uses the same index as its button, so the status
                                // shown agrees with the value the button sends.
                                g = new StatusGraphic(GetImage(_exposeEnum.Values[i]), i, enumValue);
                                _hs.AddStatusGraphicToFeature(_featRef, g);
                            }
                        }
                    }

                    // && binds before ||, so this marks lock_state under a lock parent, or mode
                    // under a cover parent, as Important.
                    if (_expose.Name == "lock_state" && _specificParent?.Type ==
                        Zigbee2MqttNet.Models.Devices.Exposes.EExposeType.Lock
                        || _expose.Name == "mode" && _specificParent?.Type ==
                        Zigbee2MqttNet.Models.Devices.Exposes.EExposeType.Cover)
                    {
                        _hs.UpdatePropertyByRef(_featRef, EProperty.FeatureDisplayType,
                            EFeatureDisplayType.Important);
                    }

                    // Both stay 0 unless the feature is a thermostat mode or an operating state,
                    // in which case the fixed pair for that case is passed to SetDeviceType.
                    var hsTypeDef = 0;
                    var hsSubTypeDef = 0;
                    if (IsThermostatMode())
                    {
                        hsTypeDef = 17;
                        hsSubTypeDef = 3;
                    }
                    else if (IsThermostatOperatingState())
                    {
                        hsTypeDef = 16;
                        hsSubTypeDef = 6;
                    }

                    Utils.SetDeviceType(_featRef, EApiType.Feature, hsTypeDef, hsSubTypeDef);
                    Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
        }

        public override void UpdateFeatureValues(object value)
        {
            try
            {
                // Match the enum values to the supplied one and update
                if (_featRef > 0)
                {
                    // Convert.ToString lets non-string values be matched against the string list;
                    // null or blank input returns without any update.
                    var sValue = Convert.ToString(value);
                    if (String.IsNullOrWhiteSpace(sValue))
                    {
                        return;
                    }
                    // IndexOf needs an exact match, so for values off, heat and cool the input
                    // heat sets the feature to 1, while an unknown value only logs a warning.
                    var i = _exposeEnum.Values.IndexOf(sValue);
                    if (i > -1)
                    {
                        _hs.UpdateFeatureValueByRef(_featRef, i);
                    }
                    else
                    {
                        Logger.LogWarning($"Cannot match value {value} to an enum value.");
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public override object GetCommand(ControlEvent cc)
        {
            object value = null;

            try
            {
                // Match the ControlValue to the index of an enum value and return it
                int controlValue = (int)cc.ControlValue;
                // The control value is truncated to an int before the range check, so 1.7 selects
                // index 1; anything outside the list logs a warning and returns null.
                if (controlValue >= 0 && controlValue < _exposeEnum.Values.Count)
                {
                    value = _exposeEnum.Values[controlValue];
                }
                else
                {
                    Logger.LogWarning($"Cannot match value {cc.ControlValue} to an enum control.");
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }

            return value;
        }

        /// <summary>
        /// Only operating states idle, heat and cool, thermostat modes off, heat, cool and auto,
        /// and action values get their own images; every other value gets the no-status image.
        /// </summary>
        private string GetImage(string enumValue)
        {
            if (IsThermostatOperatingState())
            {
                if (enumValue == "idle")
                {
                    return "images/HomeSeer/status/idle.png";
                }
                else if (enumValue == "heat")
                {
                    return "images/HomeSeer/status/heating.png";
                }
                else if (enumValue == "cool")
                {
                    return "images/HomeSeer/status/cooling.png";
                }
            }
            else if (IsThermostatMode())
            {
                if (enumValue == "off")
                {
                    return "images/HomeSeer/status/off.gif";
                }
                else if (enumValue == "heat")
                {
                    return "images/HomeSeer/status/heating.png";
                }
                else if (enumValue == "cool")
                {
                    return "images/HomeSeer/status/cooling.png";
                }
                else if (enumValue == "auto")
                {
                    return "images/HomeSeer/status/auto-mode.png";
                }
            }
            else if (_exposeEnum.Name == "action")
            {
                if (enumValue == "single")
                {
                    return "images/HomeSeer/status/Scene-Pressed-1.png";
                }
                else if (enumValue == "double")
                {
                    return "images/HomeSeer/status/Scene-Pressed-2.png";
                }
                else if (enumValue == "triple")
                {
                    return "images/HomeSeer/status/Scene-Pressed-3.png";
                }
                else if (enumValue == "quadruple")
                {
                    return "images/HomeSeer/status/Scene-Pressed-4.png";
                }
                else if (enumValue.Contains("hold"))
                {
                    return "images/HomeSeer/status/Scene-Held.png";
                }
                else if (enumValue.Contains("release"))
                {
                    return "images/HomeSeer/status/Scene-Released.png";
                }
                else
                {
                    return "images/HomeSeer/status/Scene-Pressed-1.png";
                }
            }

            return "images/HomeSeer/status/nostatus.gif";
        }

        /// <summary>
        /// True only for system_mode under a climate parent; the name alone is not enough.
        /// </summary>
        private bool IsThermostatMode()
        {
            return _specificParent?.Type ==
                   Zigbee2MqttNet.Models.Devices.Exposes.EExposeType.Climate && _expose?.Name == "system_mode";
        }

        /// <summary>
        /// The same check for running_state, which selects the operating-state images and device
        /// type.
        /// </summary>
        private bool IsThermostatOperatingState()
        {
            return _specificParent?.Type ==
                   Zigbee2MqttNet.Models.Devices.Exposes.EExposeType.Climate && _expose?.Name == "running_state";
        }
    }
}
