/*
 * Maps a Z-Wave color switch command class onto HomeSeer features. There is one feature per color
 * component reported under currentColor, plus one hexColor feature driven by a color picker. For
 * nodes where IsHSM200 or IsHSPS100 is true, there is instead a single hexColor feature with eight
 * fixed color buttons. The constructor recovers feature refs already on the device, and
 * CreateUpdateHsFeatures creates missing features and rebuilds outdated ones. The other overrides
 * use the two stored ref fields to push node reports into features, turn control events into
 * targetColor or hexColor writes, and find the value to poll for a feature.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;

using HSPI_ZWavePlus.Util;
using HSPI_ZWavePlus.ZWave;

using NLog;

using ZWaveJS.NET;

namespace HSPI_ZWavePlus.DeviceMappings
{
    class FeatureMappingColorSwitch : FeatureMappingBase
    {
        /// <summary>
        /// The numeric values double as the currentColor propertyKey and as indexes into
        /// _colorComponentFeatRefs. The members must therefore stay numbered 0 to 8 to fit that
        /// nine-slot array.
        /// </summary>
        public enum EColorComponent
        {
            WarmWhite = 0,
            ColdWhite = 1,
            Red = 2,
            Green = 3,
            Blue = 4,
            Amber = 5,
            Cyan = 6,
            Purple = 7,
            Indexed = 8
        }

        /// <summary>
        /// Button targets for a component feature: 0 is off and 255 is on. The slider covers 1 to
        /// 254 in between, so controls and graphics together span 0 to 255.
        /// </summary>
        private const int VALUE_OFF = 0;
        private const int VALUE_ON = 255;
        private const string PROPERTY_CURRENT_COLOR = "currentColor";
        private const string PROPERTY_TARGET_COLOR = "targetColor";
        private const string PROPERTY_HEX_COLOR = "hexColor";
        private const string PROPERTY_DURATION = "duration";

        /// <summary>
        /// Indexed by component number, with 0 meaning no feature is known for that component. It
        /// is sized to hold every EColorComponent value, including Indexed, which the constructor
        /// may fill but CreateUpdateHsFeatures never creates.
        /// </summary>
        private int[] _colorComponentFeatRefs = new int[9];

        /// <summary>
        /// Ref of the single hexColor feature, or 0 when none exists; the same field serves both
        /// the color-picker layout and the eight-button layout.
        /// </summary>
        private int _colorPickerFeatRef;

        public FeatureMappingColorSwitch(HsDevice dev, NetworkController network, ZWaveNode node, Endpoint endpoint, CommandClass cc, List<ValueID> valueIds)
            : base(network, node, endpoint, cc, valueIds)
        {
            // Enum.GetValues returns the members boxed, and the int loop variable unboxes each
            // one. So f runs 0 to 8, and f.ToString() gives the numeric key (for example "2" for
            // Red) that CreateHsFeature is given below, not the member name.
            foreach (int f in Enum.GetValues(typeof(EColorComponent)))
            {
                // Recovering refs here lets HandleValueUpdate and GetValueIdForPolling reach
                // features already on dev without waiting for CreateUpdateHsFeatures; a component
                // with no feature keeps 0.
                _colorComponentFeatRefs[f] = FindHsFeature(dev, PROPERTY_CURRENT_COLOR, f.ToString())?.Ref ?? 0;
            }

            _colorPickerFeatRef = FindHsFeature(dev, PROPERTY_HEX_COLOR, "")?.Ref ?? 0;
        }

        public override void CreateUpdateHsFeatures(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            // These nodes get only the button-style hexColor feature. The early return means no
            // currentColor entry in _valueIds produces a component feature for them.
            if (_node.IsHSM200() || _node.IsHSPS100())
            {
                CreateUpdateHsFeaturesForHSM200(dev, updateLegacyDev, forceUpdate);
                return;
            }

            // Each value has its own try block, so a failure on one component is logged and the
            // loop moves on to the next value.
            foreach (ValueID vid in _valueIds)
            {
                try
                {
                    var property = Convert.ToString(vid.property);

                    if (property == PROPERTY_CURRENT_COLOR)
                    {
                        // A currentColor value without a key does not name a single component and
                        // gets no feature.
                        if (vid.propertyKey == null)
                        {
                            continue;
                        }
                        int key = Convert.ToInt32(vid.propertyKey);

                        // Key 8 (Indexed) and anything above is skipped, so only components 0 to 7
                        // get features, and the key stays inside the array.
                        if (key >= 8)
                        {
                            continue;
                        }
                        ValueMetadata meta = _node.GetValueMetadataFromCache(vid, 20);
                        // A non-empty metadata label wins; otherwise propertyName is used, and
                        // either one is then title-cased.
                        string label = (!string.IsNullOrEmpty(meta?.label)) ? meta.label : vid.propertyName;
                        label = Utils.ToTitleCase(label);
                        string colorName = GetColorName((EColorComponent)key);
                        Version version;

                        if (updateLegacyDev)
                        {
                            // A positive ref from the legacy lookup replaces the stored ref; 0 or
                            // less keeps whatever the constructor found.
                            int legRef = UpdateLegacyHsFeature(dev, label, PROPERTY_CURRENT_COLOR, key.ToString(), 1, key);
                            if (legRef > 0)
                            {
                                _colorComponentFeatRefs[key] = legRef;
                            }
                        }

                        // A stored ref that HomeSeer no longer knows is treated like a missing
                        // one, so a deleted feature is recreated with the same property and key.
                        if (_colorComponentFeatRefs[key] <= 0 || !_hs.DoesRefExist(_colorComponentFeatRefs[key]))
                        {
                            _colorComponentFeatRefs[key] = CreateHsFeature(dev, label, 0, PROPERTY_CURRENT_COLOR, key.ToString());
                        }

                        // Update the HS feature if we initially created it, or if its original
                        // creation did not complete successfully (supported by setting the HSD version to null
                        // and only setting it at the end if creation is complete, core version 2.9.23+).

                        version = Utils.GetDeviceVersion(_colorComponentFeatRefs[key]);
                        // The feature is rebuilt when it has no version stamp, when its stamp is
                        // older than the running entry assembly's version, or when the caller
                        // forces it.
                        if (version == null || version < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                        {
                            // Existing controls and graphics are cleared first, so a rebuild
                            // replaces the previous set instead of appending a second copy.
                            _hs.ClearStatusControlsByRef(_colorComponentFeatRefs[key]);
                            _hs.ClearStatusGraphicsByRef(_colorComponentFeatRefs[key]);

                            // status controls

                            string onLabel = "On";
                            string offLabel = "Off";

                            StatusControl sc = new StatusControl(EControlType.Button)
                            {
                                Label = offLabel,
                                TargetValue = VALUE_OFF
                            };
                            _hs.AddStatusControlToFeature(_colorComponentFeatRefs[key], sc);

                            sc = new StatusControl(EControlType.Button)
                            {
                                Label = onLabel,
                                TargetValue = VALUE_ON
                            };
                            _hs.AddStatusControlToFeature(_colorComponentFeatRefs[key], sc);

                            // The slider range stops at 1 and 254, leaving 0 and 255 to the Off
                            // and On buttons. The color name goes into the prefix, such as "Blue
                            // Level ".
                            ValueRange vr = new ValueRange(1, 254)
                            {
                                Prefix = $"{colorName} Level "
                            };
                            sc = new StatusControl(EControlType.ValueRangeSlider)
                            {
                                IsRange = true,
                                TargetRange = vr
                            };
                            _hs.AddStatusControlToFeature(_colorComponentFeatRefs[key], sc);

                            // status graphics

                            StatusGraphic sg = new StatusGraphic(GetImage((EColorComponent)key), VALUE_OFF, offLabel);
                            _hs.AddStatusGraphicToFeature(_colorComponentFeatRefs[key], sg);
                            sg = new StatusGraphic(GetImage((EColorComponent)key), 1, 254)
                            {
                                TargetRange = { Prefix = $"{colorName} Level " }
                            };
                            _hs.AddStatusGraphicToFeature(_colorComponentFeatRefs[key], sg);
                            sg = new StatusGraphic(GetImage((EColorComponent)key), VALUE_ON, onLabel);
                            _hs.AddStatusGraphicToFeature(_colorComponentFeatRefs[key], sg);

                            // general device properties

                            int type = 0;
                            int subType = 0;
                            Utils.SetDeviceType(_colorComponentFeatRefs[key], EApiType.Feature, type, subType, "", CommandClassName);
                            Utils.SetDeviceVersion(_colorComponentFeatRefs[key], Assembly.GetEntryAssembly().GetName().Version);
                        }
                    }
                    else if (property == PROPERTY_HEX_COLOR)
                    {
                        if (updateLegacyDev)
                        {
                            int legRef = UpdateLegacyHsFeature(dev, "Custom RGB", PROPERTY_HEX_COLOR, "", 1, 9);
                            if (legRef > 0)
                            {
                                _colorPickerFeatRef = legRef;
                            }
                        }

                        // Same recovery as for components: a missing or vanished ref leads to a
                        // new Custom RGB feature.
                        if (_colorPickerFeatRef <= 0 || !_hs.DoesRefExist(_colorPickerFeatRef))
                        {
                            _colorPickerFeatRef = CreateHsFeature(dev, "Custom RGB", 0, PROPERTY_HEX_COLOR);
                        }

                        // Update the HS feature if we initially created it, or if its original
                        // creation did not complete successfully (supported by setting the HSD version to null
                        // and only setting it at the end if creation is complete, core version 2.9.23+).

                        var version = Utils.GetDeviceVersion(_colorPickerFeatRef);
                        if (version == null || version < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                        {
                            _hs.ClearStatusControlsByRef(_colorPickerFeatRef);
                            _hs.ClearStatusGraphicsByRef(_colorPickerFeatRef);

                            // status controls
                            StatusControl sc = new StatusControl(EControlType.ColorPicker)
                            {
                                ControlUse = EControlUse.ColorControl
                            };
                            _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                            // status graphics
                            StatusGraphic sg = new StatusGraphic("images/HomeSeer/status/custom-color.png", 0, 0xFFFFFF);
                            _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);

                            // general device properties
                            int type = 0;
                            int subType = 0;
                            Utils.SetDeviceType(_colorPickerFeatRef, EApiType.Feature, type, subType, "", CommandClassName);
                            Utils.SetDeviceVersion(_colorPickerFeatRef, Assembly.GetEntryAssembly().GetName().Version);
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

        /// <summary>
        /// Builds the single hexColor feature for the nodes singled out in CreateUpdateHsFeatures:
        /// eight buttons valued 0 to 7, each standing for one fixed color. The same 0 to 7
        /// numbering appears in the hex tables of HandleValueUpdate and GetCommandValue, so adding
        /// or renumbering a color means changing all three places. Unlike the main path, it does
        /// not look at _valueIds.
        /// </summary>
        private void CreateUpdateHsFeaturesForHSM200(HsDevice dev, bool updateLegacyDev, bool forceUpdate)
        {
            try
            {
                if (updateLegacyDev)
                {
                    int legRef = UpdateLegacyHsFeature(dev, "Color Control", PROPERTY_HEX_COLOR, "", 1, 4);
                    if (legRef > 0)
                    {
                        _colorPickerFeatRef = legRef;
                    }
                }

                if (_colorPickerFeatRef <= 0 || !_hs.DoesRefExist(_colorPickerFeatRef))
                {
                    _colorPickerFeatRef = CreateHsFeature(dev, "Color Control", 0, PROPERTY_HEX_COLOR);
                }

                // Update the HS feature if we initially created it, or if its original
                // creation did not complete successfully (supported by setting the HSD version to null
                // and only setting it at the end if creation is complete, core version 2.9.23+).

                var version = Utils.GetDeviceVersion(_colorPickerFeatRef);
                if (version == null || version < Assembly.GetEntryAssembly().GetName().Version || forceUpdate)
                {
                    _hs.ClearStatusControlsByRef(_colorPickerFeatRef);
                    _hs.ClearStatusGraphicsByRef(_colorPickerFeatRef);

                    // status controls

                    StatusControl sc = new StatusControl(EControlType.Button)
                    {
                        Label = "Off",
                        TargetValue = 0,
                    };
                    _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    sc = new StatusControl(EControlType.Button)
                    {
                        Label = "Red",
                        TargetValue = 1,
                    };
                    _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    sc = new StatusControl(EControlType.Button)
                    {
                        Label = "Green",
                        TargetValue = 2,
                    };
                    _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    sc = new StatusControl(EControlType.Button)
                    {
                        Label = "Blue",
                        TargetValue = 3,
                    };
                    _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    sc = new StatusControl(EControlType.Button)
                    {
                        Label = "Magenta",
                        TargetValue = 4,
                    };
                    _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    sc = new StatusControl(EControlType.Button)
                    {
                        Label = "Yellow",
                        TargetValue = 5,
                    };
                    _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    sc = new StatusControl(EControlType.Button)
                    {
                        Label = "Cyan",
                        TargetValue = 6,
                    };
                    _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    sc = new StatusControl(EControlType.Button)
                    {
                        Label = "White",
                        TargetValue = 7,
                    };
                    _hs.AddStatusControlToFeature(_colorPickerFeatRef, sc);

                    // status graphics

                    StatusGraphic sg = new StatusGraphic("images/HomeSeer/status/off.gif", 0, "Off");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/red.png", 1, "Red");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/green.png", 2, "Green");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/blue.png", 3, "Blue");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/magenta.png", 4, "Magenta");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/yellow.png", 5, "Yellow");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/cyan.png", 6, "Cyan");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);
                    sg = new StatusGraphic("images/HomeSeer/status/white.png", 7, "White");
                    _hs.AddStatusGraphicToFeature(_colorPickerFeatRef, sg);

                    // general device properties
                    int type = 0;
                    int subType = 0;
                    Utils.SetDeviceType(_colorPickerFeatRef, EApiType.Feature, type, subType, "", CommandClassName);
                    Utils.SetDeviceVersion(_colorPickerFeatRef, Assembly.GetEntryAssembly().GetName().Version);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        /// <summary>
        /// Only positive refs are collected, so components without a feature and an absent hexColor
        /// feature are left out. Order is components 0 to 8, then the hexColor feature.
        /// </summary>
        public override List<int> GetFeatureRefs()
        {
            List<int> refs = new List<int>();

            foreach (int r in _colorComponentFeatRefs)
            {
                if (r > 0)
                {
                    refs.Add(r);
                }
            }

            if (_colorPickerFeatRef > 0)
            {
                refs.Add(_colorPickerFeatRef);
            }

            return refs;
        }

        /// <summary>
        /// Routes node reports to features: currentColor goes by its numeric key into the matching
        /// component feature, and hexColor goes into the single color feature. Other properties,
        /// and components whose ref is 0, are ignored.
        /// </summary>
        public override void HandleValueUpdate(ValueAddedOrUpdated vu)
        {
            string property = Convert.ToString(vu.property);

            if (property == PROPERTY_CURRENT_COLOR)
            {
                if (vu.propertyKey == null)
                {
                    return;
                }

                // The key indexes _colorComponentFeatRefs directly, using the same numbering the
                // features were created with.
                int propertyKey = Convert.ToInt32(vu.propertyKey);

                if (_colorComponentFeatRefs[propertyKey] > 0)
                {
                    _hs.UpdateFeatureValueByRef(_colorComponentFeatRefs[propertyKey], Convert.ToDouble(vu.NewValue));
                }
                return;
            }
            else if (property == PROPERTY_HEX_COLOR)
            {
                // Uppercasing lets the table below match a report such as "ff0000" as well as
                // "FF0000".
                string hexValue = Convert.ToString(vu.NewValue)?.ToUpper();
                double newValue = 0;

                if (_node.IsHSM200() || _node.IsHSPS100())
                {
                    // convert hex value to index value
                    switch (hexValue)
                    {
                        case "000000": newValue = 0; break;
                        case "FF0000": newValue = 1; break;
                        case "00FF00": newValue = 2; break;
                        case "0000FF": newValue = 3; break;
                        case "FF00FF": newValue = 4; break;
                        case "FFFF00": newValue = 5; break;
                        case "00FFFF": newValue = 6; break;
                        case "FFFFFF": newValue = 7; break;
                    }
                }
                else
                {
                    // The base-16 parse packs RGB into one integer: "FF8000" becomes 255*65536 +
                    // 128*256 + 0 = 16744448.
                    newValue = Convert.ToInt32(hexValue, 16);
                }

                if (_colorPickerFeatRef > 0)
                {
                    _hs.UpdateFeatureValueByRef(_colorPickerFeatRef, newValue);
                }
            }
        }

        /// <summary>
        /// Turns a HomeSeer control event into a Z-Wave value write, picking the branch from the
        /// "property" extra data stored on the target feature. It returns null when that data names
        /// neither property.
        /// </summary>
        public override Tuple<ValueID, object> GetCommandValue(ControlEvent cc)
        {
            string property = Utils.GetExtraData(cc.TargetRef, "property");
            if (property == PROPERTY_CURRENT_COLOR)
            {
                // The component number comes from the feature's property_key extra data. The write
                // goes to targetColor rather than currentColor, carrying the control value (0, 255
                // or a slider level) unchanged.
                int vidx = Convert.ToInt32(Utils.GetExtraData(cc.TargetRef, "property_key"));
                return Tuple.Create(new ValueID
                {
                    property = PROPERTY_TARGET_COLOR,
                    propertyKey = vidx,
                    endpoint = _endpoint.index,
                    commandClass = _cc.id
                }, (object)cc.ControlValue);
            }
            else if (property == PROPERTY_HEX_COLOR)
            {
                ValueID vid = new ValueID
                {
                    property = PROPERTY_HEX_COLOR,
                    endpoint = _endpoint.index,
                    commandClass = _cc.id
                };

                string hexValue = "";
                if (_node.IsHSM200() || _node.IsHSPS100())
                {
                    // ControlValue is truncated to int; a number outside 0 to 7 matches no case
                    // and leaves hexValue empty.
                    switch ((int)cc.ControlValue)
                    {
                        case 0: hexValue = "000000"; break;
                        case 1: hexValue = "FF0000"; break;
                        case 2: hexValue = "00FF00"; break;
                        case 3: hexValue = "0000FF"; break;
                        case 4: hexValue = "FF00FF"; break;
                        case 5: hexValue = "FFFF00"; break;
                        case 6: hexValue = "00FFFF"; break;
                        case 7: hexValue = "FFFFFF"; break;
                    }
                }
                else
                {
                    // For the color picker, the chosen color arrives in ControlString rather than
                    // ControlValue and is passed on as it is.
                    hexValue = cc.ControlString;
                }

                return Tuple.Create(vid, (object)hexValue);
            }
            return null;
        }

        /// <summary>
        /// Maps a feature ref back to the value to poll. The hexColor feature is checked first,
        /// then the component array is scanned, with the slot index becoming the propertyKey. Polls
        /// read currentColor, not targetColor, and any ref this mapping does not hold yields null.
        /// </summary>
        public override ValueID GetValueIdForPolling(int featRef)
        {
            if (featRef == _colorPickerFeatRef)
            {
                return new ValueID
                {
                    commandClass = _cc.id,
                    endpoint = _endpoint.index,
                    property = PROPERTY_HEX_COLOR
                };
            }

            for (int i = 0; i < _colorComponentFeatRefs.Length; i++)
            {
                if (_colorComponentFeatRefs[i] == featRef)
                {
                    return new ValueID
                    {
                        commandClass = _cc.id,
                        endpoint = _endpoint.index,
                        property = PROPERTY_CURRENT_COLOR,
                        propertyKey = i
                    };
                }
            }

            return null;
        }

        // helpers
        private string GetImage(EColorComponent cc)
        {
            // Purple reuses the magenta image and Amber the yellow one; Indexed and any unmatched
            // value fall back to the custom-color image.
            switch (cc)
            {
                case EColorComponent.Red:
                    return "images/HomeSeer/status/red.png";
                case EColorComponent.Green:
                    return "images/HomeSeer/status/green.png";
                case EColorComponent.Blue:
                    return "images/HomeSeer/status/blue.png";
                case EColorComponent.WarmWhite:
                    return "images/HomeSeer/status/white-warm.png";
                case EColorComponent.ColdWhite:
                    return "images/HomeSeer/status/white-cool.png";
                case EColorComponent.Cyan:
                    return "images/HomeSeer/status/cyan.png";
                case EColorComponent.Purple:
                    return "images/HomeSeer/status/magenta.png";
                case EColorComponent.Amber:
                    return "images/HomeSeer/status/yellow.png";
                default:
                    return "images/HomeSeer/status/custom-color.png";
            }
        }

        // helpers
        private string GetColorName(EColorComponent cc)
        {
            // Indexed and any value outside the enum give "Unknown". The result feeds the slider
            // and graphic prefix, as in "Warm White Level ".
            switch (cc)
            {
                case EColorComponent.Red: return "Red";
                case EColorComponent.Green: return "Green";
                case EColorComponent.Blue: return "Blue";
                case EColorComponent.WarmWhite: return "Warm White";
                case EColorComponent.ColdWhite: return "Cold White";
                case EColorComponent.Cyan: return "Cyan";
                case EColorComponent.Purple: return "Purple";
                case EColorComponent.Amber: return "Amber";
                default: return "Unknown";
            }
        }

    }
}
