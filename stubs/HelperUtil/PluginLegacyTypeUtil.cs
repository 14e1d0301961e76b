// Stand-in for the helper library's conversions between the legacy API's types and the plugin SDK's.
using System;
using System.Collections.Generic;
using System.Globalization;
using HomeSeerAPI;
using HomeSeer.PluginSdk.Devices.Identification;
using HomeSeer.PluginSdk.Events;
using Legacy = HomeSeerAPI.EnergyAPIModule;
using Modern = HomeSeer.PluginSdk.Energy;
using ModernConst = HomeSeer.PluginSdk.Constants;

namespace HomeSeerUtil
{
    public static class PluginLegacyTypeUtil
    {
        // Enums of the two APIs share names for one meaning; a name missing on the other side throws.
        internal static TTo ByName<TTo>(Enum value) where TTo : struct =>
            Enum.TryParse(value.ToString(), true, out TTo r) ? r : throw new ArgumentException($"No {typeof(TTo).Name} for {value}");

        /// <summary>The API, type and sub-type numbers carry over as they are (the host compares both forms).</summary>
        public static TypeInfo ToModernType(this DeviceTypeInfo_m.DeviceTypeInfo info)
        {
            if (info == null) return new TypeInfo();
            return new TypeInfo
            {
                ApiType = (EApiType)info.Device_API,
                Type = info.Device_Type,
                SubType = info.Device_SubType,
                SubTypeDescription = info.Device_SubType_Description ?? ""
            };
        }

        public static ModernConst.editions ToModernType(this Enums.editions edition) => ByName<ModernConst.editions>(edition);

        // No event (Nothing from the host) gives the empty record.
        public static strEventData ToLegacyType(this EventData e) => e == null ? default : new strEventData
        {
            Event_Ref = e.Event_Ref,
            Event_Name = e.Event_Name,
            Event_Type = e.Event_Type,
            Event_Group = e.GroupName,
            GroupID = e.GroupID,
            UserNote = e.UserNote,
            Last_Time_Triggered = e.Last_Triggered,
            Flag_Enabled = e.Flag_Enabled,
            Flag_Do_Not_Log = e.Flag_Do_Not_Log
        };

        public static strEventGroupData ToLegacyType(this EventGroupData g) => new strEventGroupData { GroupID = g.GroupID, GroupName = g.GroupName };

        public static TrigActInfo ToModernType(this IPlugInAPI.strTrigActInfo t) =>
            new TrigActInfo { evRef = t.evRef, UID = t.UID, TANumber = t.TANumber, SubTANumber = t.SubTANumber, DataIn = t.DataIn };

        public static IPlugInAPI.strTrigActInfo ToLegacyType(this TrigActInfo t) =>
            new IPlugInAPI.strTrigActInfo { evRef = t.evRef, UID = t.UID, TANumber = t.TANumber, SubTANumber = t.SubTANumber, DataIn = t.DataIn };

        public static Legacy.EnergyData ToLegacyType(this Modern.EnergyData d) =>
            new Legacy.EnergyData(ByName<Legacy.enumEnergyDirection>(d.Direction))
            {
                dvRef = d.dvRef, Amount = d.Amount, Amount_Start = d.Amount_Start, Amount_End = d.Amount_End, Rate = d.Rate,
                Duration = (long)(d.Amount_End - d.Amount_Start).TotalSeconds
            };

        public static Modern.EnergyData ToModernType(this Legacy.EnergyData d) =>
            new Modern.EnergyData(ByName<ModernConst.enumEnergyDirection>(d.Direction))
            {
                dvRef = d.dvRef, Amount = d.Amount, Amount_Start = d.Amount_Start, Amount_End = d.Amount_End, Rate = d.Rate
            };

        public static Legacy.enumEnergyDevice ToLegacyType(this ModernConst.enumEnergyDevice d) => ByName<Legacy.enumEnergyDevice>(d);

        public static Modern.EnergyCalcData ToModernType(this Legacy.EnergyCalcData c) => c == null ? null : new Modern.EnergyCalcData
        {
            Name = c.Name, Range = c.Range, StartBack = c.StartBack, RoundToEvenDay = c.RoundDay, Amount = c.mvAmount, Cost = c.mvCost
        };

        // The legacy graph settings that the modern type has no field for travel in its Options.
        public static Modern.EnergyGraphData ToModernType(this Legacy.EnergyGraphData g)
        {
            if (g == null) return null;
            string I(int v) => v.ToString(CultureInfo.InvariantCulture);
            return new Modern.EnergyGraphData
            {
                ID = g.ID, Name = g.Name, dvRefs = g.dvRefs, StartTime = g.StartDate ?? default(DateTime), EndTime = g.EndDate ?? default(DateTime), Interval = (int)g.Interval,
                Options = new Dictionary<string, string>
                {
                    ["Type"] = I((int)g.Type), ["gbInterval"] = I((int)g.gbInterval), ["tsInterval"] = I((int)g.tsInterval),
                    ["YAxis"] = I(g.YAxis), ["DynamicCalc"] = I(g.DynamicCalc), ["GoBack"] = I(g.GoBack), ["Timespan"] = I(g.Timespan),
                    ["FirstOf"] = I(g.FirstOf), ["Width"] = I(g.Width), ["Height"] = I(g.Height),
                    ["MobileWidth"] = I(g.MobileWidth), ["MobileHeight"] = I(g.MobileHeight),
                    ["DefaultGraph"] = g.DefaultGraph.ToString(), ["IsLocked"] = g.IsLocked.ToString(),
                    ["IsVisible"] = g.IsVisible.ToString(), ["MultiLayered"] = g.MultiLayered.ToString()
                }
            };
        }

        public static Legacy.EnergyGraphData ToLegacyType(this Modern.EnergyGraphData g)
        {
            if (g == null) return null;
            var o = g.Options ?? new Dictionary<string, string>();
            int I(string k) => o.TryGetValue(k, out var v) && int.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, out var n) ? n : 0;
            bool B(string k) => o.TryGetValue(k, out var v) && bool.TryParse(v, out var b) && b;
            return new Legacy.EnergyGraphData
            {
                ID = g.ID, Name = g.Name, dvRefs = g.dvRefs, StartDate = g.StartTime, EndDate = g.EndTime,
                Interval = (Legacy.eGraphInterval)g.Interval, Type = (Legacy.eGraphType)I("Type"),
                gbInterval = (Legacy.eGraphInterval)I("gbInterval"), tsInterval = (Legacy.eGraphInterval)I("tsInterval"),
                YAxis = I("YAxis"), DynamicCalc = I("DynamicCalc"), GoBack = I("GoBack"), Timespan = I("Timespan"), FirstOf = I("FirstOf"),
                Width = I("Width"), Height = I("Height"), MobileWidth = I("MobileWidth"), MobileHeight = I("MobileHeight"),
                DefaultGraph = B("DefaultGraph"), IsLocked = B("IsLocked"), IsVisible = B("IsVisible"), MultiLayered = B("MultiLayered")
            };
        }
    }
}
