// Stand-in for the legacy plugin API's device controls (CAPI) and energy types.
using System;

namespace HomeSeerAPI.CAPI
{
    public enum CAPIControlResponse
    {
        Indeterminate = 0,
        All_Success = 1,
        ACCEPTED = 1,
        Some_Failed = 2,
        All_Failed = 3
    }

    /// <summary>One control of a device: a button, list, range or text box and the value it sends.</summary>
    [Serializable]
    public class CAPIControl
    {
        public CAPIControl() { }
        public CAPIControl(int dvRef) { Ref = dvRef; }
        /// <summary>A control for the feature (its ref).</summary>
        public CAPIControl(HomeSeer.PluginSdk.Devices.HsFeature feature) { Ref = feature.Ref; }

        public int Ref;
        public int CCIndex;
        public string Label = "";
        public Enums.CAPIControlType ControlType = Enums.CAPIControlType.Not_Specified;
        public ePairControlUse ControlUse = ePairControlUse.Not_Specified;
        public double ControlValue;
        public string ControlString = "";
        public string[] ControlStringList;
        public string[] ControlStringSelected = new string[0];
        /// <summary>The range pair of a range control (Nothing for other controls).</summary>
        public VSVGPairs.VSPair Range;
        /// <summary>The start and end of a range control, read from its range pair.</summary>
        public class clsValueRange
        {
            public double RangeStart;
            public double RangeEnd;
            public static implicit operator clsValueRange(VSVGPairs.VSPair p) => p == null ? null : new clsValueRange { RangeStart = p.RangeStart, RangeEnd = p.RangeEnd };
        }
        public int ControlLoc_Row;
        public int ControlLoc_Column;
        public int ControlLoc_ColumnSpan;
        public string ControlButtonCustom = "";
        public Enums.CAPIControlButtonImage ControlButtonType;
        public string DateTimeFormat = "";
        public bool Do_Update = true;
    }

    public interface ICAPIStatus
    {
        double Value { get; set; }
        string Status { get; set; }
        string ImageFile { get; set; }
        string StatusHTML { get; set; }
    }

    /// <summary>A device's status text and graphic for its current value.</summary>
    [Serializable]
    public class CAPIStatus : ICAPIStatus
    {
        public double Value { get; set; }
        public string Status { get; set; } = "";
        public string ImageFile { get; set; } = "";
        public string StatusHTML { get; set; } = "";
        /// <summary>The style class the status box is drawn with ("" for none).</summary>
        public string ClassName { get; set; } = "";
    }
}

namespace HomeSeerAPI.EnergyAPIModule
{
    public enum enumEnergyDirection
    {
        Produced = 0,
        Consumed = 1
    }

    public enum enumEnergyDevice
    {
        Consumer = 1,
        Producer = 2,
        Both = 3
    }

    public enum eGraphInterval
    {
        Minutely = 0,
        Hourly = 1,
        Daily = 2,
        Weekly = 3,
        Monthly = 4,
        Quarterly = 5,
        Yearly = 6
    }

    public enum eGraphType
    {
        Line = 0,
        Bar = 1,
        Pie = 2
    }

    /// <summary>One energy reading of a device over a time span.</summary>
    [Serializable]
    public class EnergyData
    {
        public EnergyData() { }
        public EnergyData(enumEnergyDirection direction) { Direction = direction; }

        public int ID;
        public int dvRef;
        public enumEnergyDirection Direction;
        public double Amount;
        public DateTime Amount_Start;
        public DateTime Amount_End;
        public long Duration;
        public double Rate;
        public int UserCode;
        public enumEnergyDevice Device;
    }

    /// <summary>What a stored energy graph shows and how it is drawn.</summary>
    [Serializable]
    public class EnergyGraphData
    {
        public int ID;
        public string Name = "";
        public string dvRefs = "";
        public eGraphType Type;
        public eGraphInterval Interval;
        public eGraphInterval gbInterval;
        public eGraphInterval tsInterval;
        public int YAxis;
        public int DynamicCalc;
        public DateTime? StartDate;
        public DateTime? EndDate;
        public int GoBack;
        public int Timespan;
        public int FirstOf;
        public bool DefaultGraph;
        public int Width;
        public int Height;
        public int MobileWidth;
        public int MobileHeight;
        public bool IsLocked;
        public bool IsVisible;
        public bool MultiLayered;
        /// <summary>Drawing options, comma separated: pane colour, chart colour, first two series colours, fill angle, text colour, Y-axis colour, X-axis colour.</summary>
        public string AdditionalParameters = "#FFFFFF,#FFFFFF,#1E90FF,#FF8C00,0,#000000,#000000,#000000";
    }

    /// <summary>A drawn energy graph: its settings and when it was made.</summary>
    [Serializable]
    public class EnergyGraph : EnergyGraphData
    {
        public DateTime DateGenerated;
        public string ImageTypes = "";
        /// <summary>Layer IDs drawn in place of the graph's saved links (comma list; "" for the saved ones).</summary>
        public string LinkedIDs = "";
    }

    /// <summary>A running energy calculator's window and its totals.</summary>
    [Serializable]
    public class EnergyCalcData
    {
        public string Name = "";
        public TimeSpan Range;
        public TimeSpan StartBack;
        public bool RoundDay;
        public DateTime LateDate;
        public double mvAmount;
        public double mvCost;
    }
}
