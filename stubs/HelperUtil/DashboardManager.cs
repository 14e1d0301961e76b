// Stand-in for the helper library's dashboard store: each user's dashboards and cards, kept as a JSON file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using HomeSeerMobile.Model.Dashboards;
using HomeSeerMobile.Model.Dashboards.Widgets;
using Newtonsoft.Json;

namespace HomeSeerUtil.DashboardManager
{
    public class DashboardManager
    {
        private readonly string folder;
        private readonly Dictionary<int, UserDashboards> users = new Dictionary<int, UserDashboards>();

        /// <summary>folder: where the per-user files (dashboards_&lt;user id&gt;.json) live.</summary>
        public DashboardManager(string folder) { this.folder = folder; }

        /// <summary>As the host makes it (with its application object): the files live in the install root's Data folder.</summary>
        public DashboardManager(object host) : this(Path.Combine(Directory.GetCurrentDirectory(), "Data")) { }

        public UserDashboards GetUserDashboards(int userId)
        {
            lock (users)
            {
                if (!users.TryGetValue(userId, out var u))
                    users[userId] = u = UserDashboards.Load(Path.Combine(folder, "dashboards_" + userId + ".json"));
                return u;
            }
        }
    }

    /// <summary>One user's dashboards and cards; every change is saved at once.</summary>
    public class UserDashboards
    {
        private static readonly JsonSerializerSettings Json = new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto, Formatting = Formatting.Indented };

        [JsonIgnore] private string file;

        public List<Dashboard> Dashboards { get; set; } = new List<Dashboard>();
        public List<Widget> Widgets { get; set; } = new List<Widget>();
        /// <summary>Whether the dashboard page shows its edit controls.</summary>
        [JsonIgnore] public bool EditMode { get; set; }

        internal static UserDashboards Load(string file)
        {
            var u = File.Exists(file) ? JsonConvert.DeserializeObject<UserDashboards>(File.ReadAllText(file), Json) : null;
            u = u ?? new UserDashboards();
            u.file = file;
            return u;
        }

        public void SaveDashboards()
        {
            lock (this)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(file));
                File.WriteAllText(file, JsonConvert.SerializeObject(this, Json));
            }
        }

        public bool DashboardNameExists(string name) => GetDashboardByName(name) != null;

        public Dashboard GetDashboardByName(string name) =>
            Dashboards.FirstOrDefault(d => string.Equals(d.Name, name?.Trim(), StringComparison.OrdinalIgnoreCase));

        public string DashboardNameById(string id) => Dashboards.FirstOrDefault(d => d.Id == id)?.Name ?? "";

        /// <summary>Adds a dashboard; "" when done, else why not.</summary>
        public string NewDashboard(string name)
        {
            name = name?.Trim() ?? "";
            if (name == "") return "A dashboard needs a name";
            if (DashboardNameExists(name)) return "A dashboard with the name " + name + " already exists";
            Dashboards.Add(new Dashboard { Name = name });
            SaveDashboards();
            return "";
        }

        public void DeleteDashboard(string id)
        {
            Dashboards.RemoveAll(d => d.Id == id);
            Widgets.RemoveAll(w => w.DashboardId == id);
            SaveDashboards();
        }

        public Dashboard DefaultDashboard() => Dashboards.FirstOrDefault(d => d.Default);

        public void ClearDefaultDashboard()
        {
            foreach (var d in Dashboards) d.Default = false;
        }

        public Widget WidgetById(string id) => Widgets.FirstOrDefault(w => w.Id == id);

        /// <summary>The cards of a dashboard in their order.</summary>
        public List<Widget> WidgetsForDashboard(string dashboardId) =>
            Widgets.Where(w => w.DashboardId == dashboardId).OrderBy(w => w.Order).ToList();

        /// <summary>Stores the card (replacing the one with its id) and saves.</summary>
        public void SaveWidget(Widget widget)
        {
            int i = Widgets.FindIndex(w => w.Id == widget.Id);
            if (i >= 0) Widgets[i] = widget; else Widgets.Add(widget);
            SaveDashboards();
        }

        public void DeleteWidget(string id)
        {
            Widgets.RemoveAll(w => w.Id == id);
            SaveDashboards();
        }

        /// <summary>Swaps the card with the one before it; False when it is first or unknown.</summary>
        public bool WidgetOrderUp(string id, ref Widget updated) => Move(id, -1, ref updated);

        /// <summary>Swaps the card with the one after it; False when it is last or unknown.</summary>
        public bool WidgetOrderDown(string id, ref Widget updated) => Move(id, 1, ref updated);

        private bool Move(string id, int step, ref Widget updated)
        {
            var w = WidgetById(id);
            if (w == null) return false;
            var list = WidgetsForDashboard(w.DashboardId);
            for (int k = 0; k < list.Count; k++) list[k].Order = k;
            int i = list.IndexOf(w), j = i + step;
            if (j < 0 || j >= list.Count) return false;
            list[i].Order = j;
            list[j].Order = i;
            updated = w;
            SaveDashboards();
            return true;
        }

        public string AddDeviceToDashboard(string deviceRef, string dashboardName, int[] features) =>
            AddCard(new DeviceWidget(), deviceRef, dashboardName, features);

        public string AddThermostatToDashboard(string deviceRef, string dashboardName, int[] features) =>
            AddCard(new ThermostatWidget(), deviceRef, dashboardName, features);

        public string AddMediaToDashboard(string deviceRef, string dashboardName, int[] features) =>
            AddCard(new MediaWidget(), deviceRef, dashboardName, features);

        public string AddCameraToDashboard(string cameraId, string dashboardName) =>
            AddCard(new CameraWidget(), cameraId, dashboardName, null);

        /// <summary>Puts a card drawn from the card file last on the dashboard with the id; the card's id.</summary>
        public string AddCustomCardToDashboard(string dashboardId, string cardFile)
        {
            var w = new CustomWidget { DashboardId = dashboardId ?? "", CardFile = cardFile ?? "", Order = WidgetsForDashboard(dashboardId).Count };
            SaveWidget(w);
            return w.Id;
        }

        /// <summary>Puts a card for the device (and its features, in order) last on the named dashboard; its id, or "" when there is no such dashboard.</summary>
        private string AddCard(DeviceWidget w, string deviceRef, string dashboardName, int[] features)
        {
            var d = GetDashboardByName(dashboardName);
            if (d == null) return "";
            w.DashboardId = d.Id;
            w.DeviceRef = deviceRef ?? "";
            w.Order = WidgetsForDashboard(d.Id).Count;
            int order = 0;
            foreach (var f in features ?? new int[0])
                w.AllFeatures[f.ToString()] = new DeviceWidget.FeatureProperties { Ref = f, Order = order++ };
            SaveWidget(w);
            return w.Id;
        }
    }
}
