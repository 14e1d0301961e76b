// Stand-in for the legacy plugin API's value/status and value/graphic pairs: a pair holds one value or a
// range, matches values against it and gives the status text or graphic for a value.
using System;
using System.Globalization;
using System.Runtime.Serialization;

namespace HomeSeerAPI
{
    public enum ePairStatusControl
    {
        Status = 1,
        Control = 2,
        Both = 3
    }

    public enum ePairControlUse
    {
        Not_Specified = 0,
        _On = 1,
        _Off = 2,
        _Dim = 3,
        _On_Alternate = 4,
        _HeatSetPoint = 5,
        _CoolSetPoint = 6,
        _ThermModeOff = 7,
        _ThermModeHeat = 8,
        _ThermModeCool = 9,
        _ThermModeAuto = 10,
        _DoorLock = 11,
        _DoorUnLock = 12,
        _ThermFanAuto = 13,
        _ThermFanOn = 14,
        _ColorControl = 15,
        _DimFan = 16,
        _MotionActive = 17,
        _MotionInActive = 18,
        _ContactActive = 19,
        _ContactInActive = 20,
        _Volume = 21
    }

    namespace VSVGPairs
    {
        public enum VSVGPairType
        {
            SingleValue = 1,
            Range = 2
        }

        /// <summary>Where a control is drawn in the device's control grid (1-based; 0 = not placed).</summary>
        [Serializable, DataContract]
        public class ControlLocation
        {
            [DataMember] public int Row { get; set; }
            [DataMember] public int Column { get; set; }
            [DataMember] public int ColumnSpan { get; set; }
        }

        /// <summary>A value (or range of values) with its status text and how it is controlled.</summary>
        [Serializable, DataContract]
        public class VSPair
        {
            public VSPair() : this(ePairStatusControl.Both) { }

            public VSPair(ePairStatusControl statusControl)
            {
                ControlStatus = statusControl;
                PairType = VSVGPairType.SingleValue;
                ControlUse = ePairControlUse.Not_Specified;
                Render = Enums.CAPIControlType.Not_Specified;
                IncludeValues = true;
            }

            [DataMember] public VSVGPairType PairType { get; set; }
            [DataMember] public ePairStatusControl ControlStatus { get; set; }
            [DataMember] public ePairControlUse ControlUse { get; set; }
            [DataMember] public Enums.CAPIControlType Render { get; set; }
            [DataMember] public ControlLocation Render_Location { get; set; } = new ControlLocation();
            [DataMember] public string Status { get; set; } = "";
            [DataMember] public double RangeStart { get; set; }
            [DataMember] public double RangeEnd { get; set; }
            [DataMember] public string RangeStatusPrefix { get; set; } = "";
            [DataMember] public string RangeStatusSuffix { get; set; } = "";
            [DataMember] public int RangeStatusDecimals { get; set; }
            [DataMember] public double RangeStatusDivisor { get; set; }
            [DataMember] public double ValueOffset { get; set; }
            [DataMember] public bool IncludeValues { get; set; }
            [DataMember] public bool HasScale { get; set; }
            [DataMember] public bool HasAdditionalData { get; set; }
            [DataMember] public string PairButtonImage { get; set; } = "";
            [DataMember] public Enums.CAPIControlButtonImage PairButtonImageType { get; set; }

            private double _value;
            /// <summary>The single value; for a range pair, its start.</summary>
            [DataMember]
            public double Value
            {
                get => PairType == VSVGPairType.Range ? RangeStart : _value;
                set => _value = value;
            }

            /// <summary>True when the value falls on this pair (equal to it, or inside the range, ends included).</summary>
            public bool IsValueInPair(double value) =>
                PairType == VSVGPairType.Range ? value >= RangeStart && value <= RangeEnd : value == _value;

            /// <summary>The number a range shows for a device value: divided by the divisor, then shifted by the offset.</summary>
            public double RangeStatusValue(double value)
            {
                double v = value;
                if (RangeStatusDivisor != 0) v /= RangeStatusDivisor;
                return v + ValueOffset;
            }

            /// <summary>Maps a shown (status) number back to the device value a control sends.</summary>
            public double ReverseRangeStatusToControl(double statusValue)
            {
                double v = statusValue - ValueOffset;
                if (RangeStatusDivisor != 0) v *= RangeStatusDivisor;
                return v;
            }

            /// <summary>Status text of a value: the pair's text, or the range's prefix, number and suffix.</summary>
            public string GetPairString(double value, string scaleText, string[] additionalData)
            {
                if (PairType == VSVGPairType.Range) return GetRangePairString(value, scaleText, additionalData);
                return Substitute(Status ?? "", scaleText, additionalData);
            }

            public string GetRangePairString(double value, string scaleText, string[] additionalData)
            {
                string number = "";
                if (IncludeValues)
                {
                    int dec = Math.Max(0, Math.Min(15, RangeStatusDecimals));
                    number = Math.Round(RangeStatusValue(value), dec).ToString("F" + dec, CultureInfo.CurrentCulture);
                }
                return Substitute((RangeStatusPrefix ?? "") + number + (RangeStatusSuffix ?? ""), scaleText, additionalData);
            }

            // "@S@" stands for the device's scale text, "@%N@" for its N-th additional display string.
            private string Substitute(string text, string scaleText, string[] additionalData)
            {
                if (HasScale) text = text.Replace("@S@", scaleText ?? "");
                if (HasAdditionalData && additionalData != null)
                    for (int i = 0; i < additionalData.Length; i++)
                        text = text.Replace("@%" + i + "@", additionalData[i] ?? "");
                return text;
            }

            public override string ToString() => PairType == VSVGPairType.Range
                ? RangeStart.ToString(CultureInfo.InvariantCulture) + " to " + RangeEnd.ToString(CultureInfo.InvariantCulture)
                : (Status ?? "");
        }

        /// <summary>A value (or range of values) with the image shown for it.</summary>
        [Serializable, DataContract]
        public class VGPair
        {
            [DataMember] public VSVGPairType PairType { get; set; } = VSVGPairType.SingleValue;
            [DataMember] public double Set_Value { get; set; }
            [DataMember] public double RangeStart { get; set; }
            [DataMember] public double RangeEnd { get; set; }
            [DataMember] public string Graphic { get; set; } = "";
            [DataMember] public bool HasAdditionalData { get; set; }
            /// <summary>Text options of a range graphic (prefix, suffix, decimals); Nothing for a single value.</summary>
            [DataMember] public VSPair Range { get; set; }

            /// <summary>The single value; for a range pair, its start.</summary>
            public double Value => PairType == VSVGPairType.Range ? RangeStart : Set_Value;

            public bool IsValueInPair(double value) =>
                PairType == VSVGPairType.Range ? value >= RangeStart && value <= RangeEnd : value == Set_Value;

            /// <summary>The graphic for a value on this pair, else "".</summary>
            public string GetGraphic(double value) => IsValueInPair(value) ? (Graphic ?? "") : "";
        }
    }
}
