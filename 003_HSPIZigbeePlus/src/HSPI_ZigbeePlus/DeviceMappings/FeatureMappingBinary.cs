/*
 * Maps a two-state Zigbee2MQTT expose onto one HomeSeer feature whose value is 0 for off and 1 for
 * on. The constructor finds any feature already stored for the expose. CreateUpdateHsFeatures
 * creates the feature if needed and rebuilds its buttons and status graphics when its stored
 * version is missing or older than the running plugin. UpdateFeatureValues turns an incoming
 * device value into 0 or 1, and GetCommand turns a pressed control value back into the device's
 * own on, off or toggle value, all through the reference held in _featRef.
 */
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HSPI_ZigbeePlus.Util;
using System;
using System.Reflection;
using Utils = HSPI_ZigbeePlus.Util.Utils;
using Zigbee2MqttNet.Models.Devices.Exposes;

namespace HSPI_ZigbeePlus.DeviceMappings
{
    internal class FeatureMappingBinary : FeatureMappingBase
    {
        private const int VALUE_OFF = 0;
        private const int VALUE_ON = 1;
        /// <summary>
        /// Used only as a button target value; UpdateFeatureValues never writes it as the feature's
        /// status, so no status graphic is defined for it.
        /// </summary>
        private const int VALUE_TOGGLE = -1000;

        /// <summary>
        /// HomeSeer reference of the feature; it is 0 until one is found or created, and value
        /// updates are skipped while it is 0.
        /// </summary>
        private int _featRef;

        private ExposeBinary _exposeBinary
        {
            get { return _expose as ExposeBinary; }
        }

        public FeatureMappingBinary(HsDevice dev, string ieeeAddress, ExposeBinary expose,
            ExposeSpecific specificParent,
            ExposeComposite compositeParent) : base(ieeeAddress, expose, specificParent, compositeParent)
        {
            // Picks up a feature already stored for this expose so that it is reused rather than
            // duplicated; 0 when none exists.
            _featRef = FindHsFeature(dev)?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool forceUpdate)
        {
            try
            {
                // Creates the feature, starting at off, when none was found or the stored
                // reference no longer exists in HomeSeer.
                if (_featRef <= 0 || !_hs.DoesRefExist(_featRef))
                {
                    _featRef = CreateHsFeature(dev, VALUE_OFF);
                }

                var deviceVersion = Utils.GetDeviceVersion(_featRef);
                // Controls and graphics are rebuilt only when the feature has no stored version,
                // has one older than the running assembly, or forceUpdate is set; otherwise the
                // existing setup is kept as it is.
                if (deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly().GetName().Version ||
                    forceUpdate)
                {
                    // Update Features
                    _hs.ClearStatusControlsByRef(_featRef);
                    // Both lists are cleared first so that running the setup again does not add
                    // duplicate controls and graphics.
                    _hs.ClearStatusGraphicsByRef(_featRef);

                    StatusGraphic g;
                    StatusControl sc;

                    var onLabel = "On";
                    var offLabel = "Off";

                    if (_expose.Name == "contact")
                    {
                        onLabel = "Open";
                        offLabel = "Closed";
                    }

                    // Labels are settled in order: On and Off, then Open and Closed for a contact,
                    // then the device's own values when they are strings; a boolean ValueOn keeps
                    // the earlier label.
                    if (_exposeBinary.ValueOn is string)
                    {
                        onLabel = Utils.SnakeCaseToTitleCase(_exposeBinary.ValueOn.ToString());
                    }

                    if (_exposeBinary.ValueOff is string)
                    {
                        offLabel = Utils.SnakeCaseToTitleCase(_exposeBinary.ValueOff.ToString());
                    }

                    // Buttons are added only for writable exposes; each button's target value is
                    // the HomeSeer value that GetCommand later maps back to the device value.
                    if (_expose.IsWritable())
                    {
                        sc = new StatusControl(EControlType.Button);
                        sc.Label = offLabel;
                        sc.TargetValue = VALUE_OFF;
                        sc.ControlUse = EControlUse.Off;
                        _hs.AddStatusControlToFeature(_featRef, sc);

                        sc = new StatusControl(EControlType.Button);
                        sc.Label = onLabel;
                        sc.TargetValue = VALUE_ON;
                        sc.ControlUse = EControlUse.On;
                        _hs.AddStatusControlToFeature(_featRef, sc);

                        // The toggle button appears only when the device declares a toggle value,
                        // and it is given no ControlUse.
                        if (_exposeBinary.ValueToggle != null)
                        {
                            var toggleLabel = "Toggle";

                            if (_exposeBinary.ValueToggle is string)
                            {
                                toggleLabel = Utils.SnakeCaseToTitleCase(_exposeBinary.ValueToggle.ToString());
                            }

                            sc = new StatusControl(EControlType.Button);
                            sc.Label = toggleLabel;
                            sc.TargetValue = VALUE_TOGGLE;

                            _hs.AddStatusControlToFeature(_featRef, sc);
                        }
                    }

                    // Graphics are added only for published exposes, one for each state, with the
                    // same labels as the buttons.
                    if (_expose.IsPublished())
                    {
                        g = new StatusGraphic(GetImage(false), VALUE_OFF, offLabel);
                        _hs.AddStatusGraphicToFeature(_featRef, g);
                        g = new StatusGraphic(GetImage(true), VALUE_ON, onLabel);
                        _hs.AddStatusGraphicToFeature(_featRef, g);
                    }

                    // A feature named state gets the Important display type.
                    if (_expose.Name == "state")
                    {
                        _hs.UpdatePropertyByRef(_featRef, EProperty.FeatureDisplayType,
                            EFeatureDisplayType.Important);
                    }

                    Utils.SetDeviceType(_featRef);
                    // Storing the running version marks the feature as current, so the next call
                    // without forceUpdate skips the rebuild.
                    Utils.SetDeviceVersion(_featRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception e)
            {
                // The error message is logged at error level and the full trace at debug level,
                // and the method returns normally.
                Logger.LogError(e.Message);
                Logger.LogDebug(e.ToString());
            }
        }

        private string GetImage(bool forOn)
        {
            if (_expose.Name == "contact")
            {
                return ImagesStatusDir + (forOn ? "open.png" : "closed.png");
            }
            return ImagesStatusDir + (forOn ? "on.gif" : "off.gif");
        }

        public override void UpdateFeatureValues(object value)
        {
            try
            {
                // Match the binary values to the supplied one and update
                if (_featRef > 0)
                {
                    // object.Equals needs type and value to match, so a boxed true matches a
                    // boolean ValueOn but not the string "true"; a value matching neither leaves
                    // the feature unchanged.
                    if (value.Equals(_exposeBinary.ValueOn))
                    {
                        _hs.UpdateFeatureValueByRef(_featRef, VALUE_ON);
                    }
                    else if (value.Equals(_exposeBinary.ValueOff))
                    {
                        _hs.UpdateFeatureValueByRef(_featRef, VALUE_OFF);
                    }
                    else
                    {
                        Logger.LogError($"Cannot match value {value} to a binary value.");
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
            // Stays null when the control value matches none of the three constants or an
            // exception is caught.
            object value = null;

            try
            {
                // Match the ControlValue to the binary values and return it
                if (cc.ControlValue == VALUE_OFF)
                {
                    value = _exposeBinary.ValueOff;
                }
                else if (cc.ControlValue == VALUE_ON)
                {
                    value = _exposeBinary.ValueOn;
                }
                else if (cc.ControlValue == VALUE_TOGGLE)
                {
                    value = _exposeBinary.ValueToggle;
                }
                else
                {
                    Logger.LogError($"Cannot match value {cc.ControlValue} to a binary control.");
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }

            return value;
        }
    }
}
