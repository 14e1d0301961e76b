// Stand-in for the plugin SDK: value ranges, status graphics and status controls, and their look-ups by value.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HomeSeer.PluginSdk.Devices
{
    /// <summary>A span of values from Min to Max (both included), shown with a prefix, decimals and a suffix.</summary>
    public class ValueRange
    {
        public double Min { get; set; }
        public double Max { get; set; }
        public string Prefix { get; set; } = "";
        public string Suffix { get; set; } = "";
        public int DecimalPlaces { get; set; }

        public ValueRange()
        {
        }

        public ValueRange(double min, double max)
        {
            if (min > max) throw new ArgumentOutOfRangeException(nameof(min), "The minimum must not be above the maximum.");
            Min = min;
            Max = max;
        }

        public bool IsValueInRange(double value)
        {
            return value >= Min && value <= Max;
        }

        /// <summary>Puts the feature's additional status strings in for "@%N@" (N from 0).</summary>
        internal static string Substitute(string text, string[] additionalData)
        {
            if (text == null || additionalData == null) return text;
            for (int i = 0; i < additionalData.Length; i++)
                text = text.Replace("@%" + i + "@", additionalData[i] ?? "");
            return text;
        }

        public string GetStringForValue(double value)
        {
            var places = Math.Max(0, DecimalPlaces);
            return Prefix + Math.Round(value, places, MidpointRounding.AwayFromZero).ToString("F" + places, CultureInfo.InvariantCulture) + Suffix;
        }
    }

    /// <summary>An image shown for one value or for a range of values.</summary>
    public class StatusGraphic
    {
        public string Graphic { get; set; } = "";
        public string Label { get; set; } = "";
        public bool IsRange { get; set; }
        public double Value { get; set; }
        public ValueRange TargetRange { get; set; } = new ValueRange();
        public int ControlUse { get; set; }
        public bool HasAdditionalData { get; set; }

        public StatusGraphic()
        {
        }

        public StatusGraphic(string imagePath, double targetValue, string label = "")
        {
            Graphic = imagePath;
            Value = targetValue;
            Label = label ?? "";
            TargetRange = new ValueRange(targetValue, targetValue);
        }

        public StatusGraphic(string imagePath, double minValue, double maxValue) : this(imagePath, new ValueRange(minValue, maxValue))
        {
        }

        public StatusGraphic(string imagePath, ValueRange targetRange)
        {
            Graphic = imagePath;
            IsRange = true;
            TargetRange = targetRange ?? throw new ArgumentNullException(nameof(targetRange));
            Value = targetRange.Min;
        }

        /// <summary>The range's ends (the value for a single-value graphic); setting one sets the range's end.</summary>
        public double RangeMin { get => IsRange ? TargetRange.Min : Value; set => TargetRange.Min = value; }
        public double RangeMax { get => IsRange ? TargetRange.Max : Value; set => TargetRange.Max = value; }

        public bool IsValueInRange(double value)
        {
            return IsRange ? TargetRange.IsValueInRange(value) : value == Value;
        }

        /// <summary>
        /// The label; for a range without a label, the value written with the range's prefix, decimals and
        /// suffix. With HasAdditionalData, "@%N@" becomes the N-th additional status string.
        /// </summary>
        public string GetLabelForValue(double value, string[] additionalData = null)
        {
            if (!IsValueInRange(value)) throw new ArgumentOutOfRangeException(nameof(value), "The value is not covered by this graphic.");
            var label = !IsRange || !string.IsNullOrEmpty(Label) ? Label : TargetRange.GetStringForValue(value);
            return HasAdditionalData ? ValueRange.Substitute(label, additionalData) : label;
        }

        public bool TryGetLabelForValue(out string label, double value, string[] additionalData = null)
        {
            label = IsValueInRange(value) ? GetLabelForValue(value, additionalData) : null;
            return label != null;
        }
    }

    /// <summary>The status graphics of a feature, looked up by value.</summary>
    public class StatusGraphicCollection : IEnumerable<StatusGraphic>
    {
        private readonly List<StatusGraphic> _graphics = new List<StatusGraphic>();

        public StatusGraphicCollection()
        {
        }

        public StatusGraphicCollection(IEnumerable<StatusGraphic> graphics)
        {
            AddRange(graphics);
        }

        public List<StatusGraphic> Values => _graphics.ToList();
        public int Count => _graphics.Count;

        public void Add(StatusGraphic graphic)
        {
            if (graphic == null) throw new ArgumentNullException(nameof(graphic));
            _graphics.Add(graphic);
        }

        public void AddRange(IEnumerable<StatusGraphic> graphics)
        {
            if (graphics == null) return;
            foreach (var g in graphics) Add(g);
        }

        public bool ContainsValue(double value) => _graphics.Any(g => g.IsValueInRange(value));

        public StatusGraphic GetGraphicForValue(double value) => _graphics.FirstOrDefault(g => g.IsValueInRange(value));

        /// <summary>The graphic that covers the value.</summary>
        public StatusGraphic this[double value] => GetGraphicForValue(value) ?? throw new KeyNotFoundException($"No graphic for value {value}.");

        /// <summary>Every graphic that covers some value between min and max.</summary>
        public List<StatusGraphic> GetGraphicsForRange(double min, double max)
        {
            return _graphics.Where(g => g.RangeMin <= max && g.RangeMax >= min).ToList();
        }

        public IEnumerator<StatusGraphic> GetEnumerator() => _graphics.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace HomeSeer.PluginSdk.Devices.Controls
{
    public enum EControlType
    {
        NotSpecified = 1,
        Button = 2,
        ValueRangeDropDown = 3,
        ValueRangeSlider = 4,
        TextList = 5,
        SingleTextFromList = TextList,
        TextBoxNumber = 6,
        TextBoxString = 7,
        ColorPicker = 8,
        Radio = 9,
    }

    public enum EControlUse
    {
        NotSpecified = 0,
        On = 1,
        Off = 2,
        Dim = 3,
        OnAlternate = 4,
        Play = 5,
        Pause = 6,
        Stop = 7,
        Forward = 8,
        Rewind = 9,
        Repeat = 10,
        Shuffle = 11,
        HeatSetPoint = 12,
        CoolSetPoint = 13,
        ThermModeOff = 14,
        ThermModeHeat = 15,
        ThermModeCool = 16,
        ThermModeAuto = 17,
        DoorLock = 18,
        DoorUnLock = 19,
        ThermFanAuto = 20,
        ThermFanOn = 21,
        ColorControl = 22,
        DimFan = 23,
        MotionActive = 24,
        MotionInActive = 25,
        Volume = 26,
        IncrementValue = 27,
        DecrementValue = 28,
        IncreaseSetpoint = 29,
        DecreaseSetpoint = 30,
    }

    /// <summary>Where a control sits on the device's control grid.</summary>
    public class ControlLocation
    {
        public int Row { get; set; } = 1;
        public int Column { get; set; } = 1;
        public int ColumnSpan { get; set; } = 1;

        public ControlLocation()
        {
        }

        public ControlLocation(int row, int column, int columnSpan = 1)
        {
            Row = row;
            Column = column;
            ColumnSpan = columnSpan;
        }
    }

    /// <summary>A control a user can use to set a feature to one value or a value out of a range.</summary>
    public class StatusControl
    {
        public EControlType ControlType { get; set; } = EControlType.NotSpecified;
        public EControlUse ControlUse { get; set; }
        public string Label { get; set; } = "";
        public bool IsRange { get; set; }
        public double TargetValue { get; set; }
        public ValueRange TargetRange { get; set; } = new ValueRange();
        public ControlLocation Location { get; set; } = new ControlLocation();
        /// <summary>True when the control's value may be sent but is not shown as a status.</summary>
        public bool IsInvalidStatusTarget { get; set; }
        public bool HasAdditionalData { get; set; }

        public StatusControl()
        {
        }

        public StatusControl(EControlType type)
        {
            ControlType = type;
            IsRange = type == EControlType.ValueRangeDropDown || type == EControlType.ValueRangeSlider;
        }

        public bool IsValueInRange(double value)
        {
            return IsRange ? TargetRange.IsValueInRange(value) : value == TargetValue;
        }

        /// <summary>
        /// The label for a single value; for a range, the value written with the range's prefix, decimals
        /// and suffix. With HasAdditionalData, "@%N@" becomes the N-th additional status string.
        /// </summary>
        public string GetLabelForValue(double value, string[] additionalData = null)
        {
            if (!IsValueInRange(value)) throw new ArgumentOutOfRangeException(nameof(value), "The value is not covered by this control.");
            var label = IsRange ? TargetRange.GetStringForValue(value) : Label;
            return HasAdditionalData ? ValueRange.Substitute(label, additionalData) : label;
        }

        public bool TryGetLabelForValue(out string label, double value, string[] additionalData = null)
        {
            label = IsValueInRange(value) ? GetLabelForValue(value, additionalData) : null;
            return label != null;
        }
    }

    /// <summary>The status controls of a feature, looked up by value, label or use.</summary>
    public class StatusControlCollection : IEnumerable<StatusControl>
    {
        private readonly List<StatusControl> _controls = new List<StatusControl>();

        public StatusControlCollection()
        {
        }

        public StatusControlCollection(IEnumerable<StatusControl> controls)
        {
            AddRange(controls);
        }

        public List<StatusControl> Values => _controls.ToList();
        public int Count => _controls.Count;

        public void Add(StatusControl control)
        {
            if (control == null) throw new ArgumentNullException(nameof(control));
            _controls.Add(control);
        }

        public void AddRange(IEnumerable<StatusControl> controls)
        {
            if (controls == null) return;
            foreach (var c in controls) Add(c);
        }

        public bool ContainsValue(double value) => _controls.Any(c => c.IsValueInRange(value));

        public StatusControl GetControlForValue(double value) => _controls.FirstOrDefault(c => c.IsValueInRange(value));

        /// <summary>The control that covers the value.</summary>
        public StatusControl this[double value] => GetControlForValue(value) ?? throw new KeyNotFoundException($"No control for value {value}.");

        /// <summary>Every control that covers some value between min and max.</summary>
        public List<StatusControl> GetControlsForRange(double min, double max)
        {
            return _controls.Where(c => (c.IsRange ? c.TargetRange.Min : c.TargetValue) <= max
                                        && (c.IsRange ? c.TargetRange.Max : c.TargetValue) >= min).ToList();
        }

        public IEnumerator<StatusControl> GetEnumerator() => _controls.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A request from the host to a plugin to set a feature.</summary>
    public class ControlEvent
    {
        public int TargetRef { get; set; }
        public double ControlValue { get; set; }
        public string ControlString { get; set; } = "";
        public EControlUse ControlUse { get; set; }
        public EControlType ControlType { get; set; }
        public string Label { get; set; } = "";
        public int CCIndex { get; set; }

        public ControlEvent()
        {
        }

        public ControlEvent(int targetRef)
        {
            TargetRef = targetRef;
        }
    }
}
