// Stand-in for the helper library's device conversions: a plugin SDK status control or graphic as a legacy pair.
using System;
using HomeSeerAPI;
using HomeSeerAPI.VSVGPairs;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HomeSeerUtil.Devices.Util
{
    public static class Controls
    {
        private static Enums.CAPIControlType Render(EControlType t)
        {
            switch (t)
            {
                case EControlType.Button: return Enums.CAPIControlType.Button;
                case EControlType.ValueRangeDropDown: return Enums.CAPIControlType.ValuesRange;
                case EControlType.ValueRangeSlider: return Enums.CAPIControlType.ValuesRangeSlider;
                case EControlType.TextList: return Enums.CAPIControlType.List_Text_from_List;
                case EControlType.TextBoxNumber: return Enums.CAPIControlType.TextBox_Number;
                case EControlType.TextBoxString: return Enums.CAPIControlType.TextBox_String;
                case EControlType.ColorPicker: return Enums.CAPIControlType.Color_Picker;
                case EControlType.Radio: return Enums.CAPIControlType.Radio_Option;
                default: return Enums.CAPIControlType.Not_Specified;
            }
        }

        /// <summary>A control-only pair for the control's value or range, with its label, use, kind and place.</summary>
        public static VSPair ToLegacyVsPair(this StatusControl c)
        {
            var p = new VSPair(ePairStatusControl.Control)
            {
                Render = Render(c.ControlType),
                ControlUse = Enum.TryParse("_" + c.ControlUse, true, out ePairControlUse use) ? use : ePairControlUse.Not_Specified,
                Render_Location = new HomeSeerAPI.VSVGPairs.ControlLocation { Row = c.Location?.Row ?? 0, Column = c.Location?.Column ?? 0, ColumnSpan = c.Location?.ColumnSpan ?? 0 }
            };
            if (c.IsRange)
            {
                p.PairType = VSVGPairType.Range;
                p.RangeStart = c.TargetRange.Min;
                p.RangeEnd = c.TargetRange.Max;
                p.RangeStatusPrefix = c.TargetRange.Prefix ?? "";
                p.RangeStatusSuffix = c.TargetRange.Suffix ?? "";
                p.RangeStatusDecimals = c.TargetRange.DecimalPlaces;
            }
            else
            {
                p.PairType = VSVGPairType.SingleValue;
                p.Value = c.TargetValue;
                p.Status = c.Label ?? "";
            }
            return p;
        }
    }

    public static class Graphics
    {
        /// <summary>A graphic pair for the graphic's value or range, keeping a range's text options.</summary>
        public static VGPair ToLegacyVgPair(this StatusGraphic g)
        {
            var p = new VGPair { Graphic = g.Graphic ?? "", HasAdditionalData = g.HasAdditionalData };
            if (g.IsRange)
            {
                p.PairType = VSVGPairType.Range;
                p.RangeStart = g.TargetRange.Min;
                p.RangeEnd = g.TargetRange.Max;
                p.Range = new VSPair(ePairStatusControl.Status)
                {
                    PairType = VSVGPairType.Range, RangeStart = p.RangeStart, RangeEnd = p.RangeEnd,
                    RangeStatusPrefix = g.TargetRange.Prefix ?? "", RangeStatusSuffix = g.TargetRange.Suffix ?? "",
                    RangeStatusDecimals = g.TargetRange.DecimalPlaces, HasAdditionalData = g.HasAdditionalData
                };
            }
            else
            {
                p.PairType = VSVGPairType.SingleValue;
                p.Set_Value = g.Value;
            }
            return p;
        }
    }
}
