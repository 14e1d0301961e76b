// Stand-in for the dashboard model: dashboards and the cards (widgets) placed on them, with their display options.
using System;
using System.Collections.Generic;
using System.Linq;

namespace HomeSeerMobile.Model.Dashboards
{
    public enum DASHBOARD_LAYOUT
    {
        RowCol = 0,
        Grid = 1,
        CUSTOM = 2
    }

    /// <summary>A named page of cards with its own look and the default look of its cards.</summary>
    public class Dashboard
    {
        public string Id { get; set; } = Guid.NewGuid().ToString("N");
        public string Name { get; set; } = "";
        public bool Default { get; set; }
        public DASHBOARD_LAYOUT Layout { get; set; }
        public bool HideHeader { get; set; }
        public bool HideNavbar { get; set; }
        public string BackgroundColor { get; set; } = "";
        public string BackgroundImage { get; set; } = "";
        public string BackgroundOpacity { get; set; } = "";
        public bool StretchBackground { get; set; }
        public int FormatBorderSize { get; set; }
        public string FormatBorderRadius { get; set; } = "";
        public string FormatBorderColor { get; set; } = "";
        public string FormatBackgroundColor { get; set; } = "";
        public string FormatBackgroundImage { get; set; } = "";
        public string FormatBackgroundOpacity { get; set; } = "";
        public bool FormatStretchBackground { get; set; }
    }
}

namespace HomeSeerMobile.Model.Dashboards.Widgets
{
    public enum EWidgetType
    {
        Device = 1,
        DeviceWidget = 1,
        Control = 1,
        Thermostat = 2,
        ThermostatWidget = 2,
        Media = 3,
        MediaWidget = 3,
        Camera = 4,
        CameraWidget = 4,
        Custom = 5,
        CustomWidget = 5,
        Audio = 6,
        Ping = 7,
        Presence = 8
    }

    /// <summary>One card on a dashboard: where it sits, how it looks, and values its card file saved.</summary>
    public class Widget
    {
        public Widget() { }

        /// <summary>A copy of another card under a new id.</summary>
        protected Widget(Widget from)
        {
            Type = from.Type; CardFile = from.CardFile; DashboardId = from.DashboardId;
            Width = from.Width; Height = from.Height; Left = from.Left; Top = from.Top; Order = from.Order;
            BackgroundColor = from.BackgroundColor; BackgroundImage = from.BackgroundImage; BackgroundOpacity = from.BackgroundOpacity;
            StretchBackground = from.StretchBackground; BorderColor = from.BorderColor; BorderRadius = from.BorderRadius; BorderSize = from.BorderSize;
            SavedValues = new Dictionary<string, string>(from.SavedValues);
        }

        public string Id { get; set; } = Guid.NewGuid().ToString("N");
        public virtual EWidgetType Type { get; set; }
        public string CardFile { get; set; } = "";
        public string DashboardId { get; set; } = "";
        public int Width { get; set; }
        public int Height { get; set; }
        public int Left { get; set; } = -1;
        public int Top { get; set; } = -1;
        public int Order { get; set; }
        public string BackgroundColor { get; set; } = "";
        public string BackgroundImage { get; set; } = "";
        public string BackgroundOpacity { get; set; } = "";
        public bool StretchBackground { get; set; }
        public string BorderColor { get; set; } = "";
        public string BorderRadius { get; set; } = "";
        public int BorderSize { get; set; }
        public Dictionary<string, string> SavedValues { get; set; } = new Dictionary<string, string>();
        // Which parts of the card show (the page sets them on any card it looks up).
        public bool ShowName { get; set; } = true;
        public bool ShowLocation1 { get; set; } = true;
        public bool ShowLocation2 { get; set; } = true;
        public bool ShowFeatureBar { get; set; } = true;

        public string GetSavedValue(string name) => name != null && SavedValues.TryGetValue(name, out var v) ? v : "";
        public void SaveSavedValue(string name, string value) => SavedValues[name] = value ?? "";
        public Dictionary<string, string> GetSavedValues() => new Dictionary<string, string>(SavedValues);
        public void ClearSavedValues() => SavedValues.Clear();
    }

    /// <summary>A card showing a device and a chosen set of its features.</summary>
    public class DeviceWidget : Widget
    {
        /// <summary>How one feature of the device shows on the card.</summary>
        public class FeatureProperties
        {
            public int Ref { get; set; }
            public int Order { get; set; }
            public bool ShowFeature { get; set; } = true;
            public bool ShowName { get; set; } = true;
            public bool ShowStatusText { get; set; } = true;
            public bool ShowControls { get; set; } = true;
        }

        public DeviceWidget() { Type = EWidgetType.Device; CardFile = "Internal/card_device.html"; }

        /// <summary>A copy of another device card, placed on the given dashboard.</summary>
        public DeviceWidget(DeviceWidget from, string dashboardId) : base(from)
        {
            DashboardId = dashboardId;
            DeviceRef = from.DeviceRef;
            AllFeatures = from.AllFeatures.ToDictionary(k => k.Key, k => new FeatureProperties
            {
                Ref = k.Value.Ref, Order = k.Value.Order, ShowFeature = k.Value.ShowFeature,
                ShowName = k.Value.ShowName, ShowStatusText = k.Value.ShowStatusText, ShowControls = k.Value.ShowControls
            });
            ShowName = from.ShowName; ShowLocation1 = from.ShowLocation1; ShowLocation2 = from.ShowLocation2;
            ShowFeatureBar = from.ShowFeatureBar; ShowLastChange = from.ShowLastChange;
            NameColor = from.NameColor; NameSize = from.NameSize; LocationColor = from.LocationColor; LocationSize = from.LocationSize;
            FeatureNameColor = from.FeatureNameColor; FeatureNameSize = from.FeatureNameSize;
            FeatureStatusColor = from.FeatureStatusColor; FeatureStatusSize = from.FeatureStatusSize;
            LastChangeColor = from.LastChangeColor; LastChangeSize = from.LastChangeSize;
            StatusColor = from.StatusColor; StatusSize = from.StatusSize;
        }

        public string DeviceRef { get; set; } = "";
        /// <summary>Features keyed by their ref (as text).</summary>
        public Dictionary<string, FeatureProperties> AllFeatures { get; set; } = new Dictionary<string, FeatureProperties>();
        // Working copies while the card's edit dialog is open.
        public string DeviceRefTemp { get; set; } = "";
        public List<FeatureProperties> AllFeaturesTemp { get; set; } = new List<FeatureProperties>();

        public bool ShowLastChange { get; set; } = true;
        public bool ShowTemperature { get; set; } = true;
        public bool ShowHeatControls { get; set; } = true;
        public bool ShowCoolControls { get; set; } = true;
        public bool ShowModeControls { get; set; } = true;
        public bool ShowFanModeControls { get; set; } = true;
        public bool ShowArtwork { get; set; } = true;
        public bool ShowPlayerControls { get; set; } = true;
        public bool ShowPlayerStatus { get; set; } = true;
        public bool ShowVolume { get; set; } = true;
        public string NameColor { get; set; } = "";
        public string NameSize { get; set; } = "";
        public string LocationColor { get; set; } = "";
        public string LocationSize { get; set; } = "";
        public string FeatureNameColor { get; set; } = "";
        public string FeatureNameSize { get; set; } = "";
        public string FeatureStatusColor { get; set; } = "";
        public string FeatureStatusSize { get; set; } = "";
        public string LastChangeColor { get; set; } = "";
        public string LastChangeSize { get; set; } = "";
        public string StatusColor { get; set; } = "";
        public string StatusSize { get; set; } = "";
    }

    public class ThermostatWidget : DeviceWidget
    {
        public ThermostatWidget() { Type = EWidgetType.Thermostat; CardFile = "Internal/card_thermostat.html"; }
    }

    public class MediaWidget : DeviceWidget
    {
        public MediaWidget() { Type = EWidgetType.Media; CardFile = "Internal/card_media.html"; }
    }

    /// <summary>A camera's picture; DeviceRef holds the camera id.</summary>
    public class CameraWidget : DeviceWidget
    {
        public CameraWidget() { Type = EWidgetType.Camera; CardFile = "Internal/card_camera.html"; }
    }

    /// <summary>A card drawn from a card file with the values that file saved.</summary>
    public class CustomWidget : DeviceWidget
    {
        public CustomWidget() { Type = EWidgetType.Custom; CardFile = ""; }

        /// <summary>A copy of another custom card on the same dashboard.</summary>
        public CustomWidget(CustomWidget from) : base(from, from.DashboardId) { Type = EWidgetType.Custom; }
    }
}
