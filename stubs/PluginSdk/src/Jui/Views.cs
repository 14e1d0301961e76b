// Stand-in for the plugin SDK's Jui page model: pages of views, JSON both ways, and HTML where the server shows them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using HomeSeer.Jui.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace HomeSeer.Jui.Types
{
    public enum EViewType { Undefined = -1, Label = 0, Input, SelectList, Toggle, TimeSpan, NavigateButton, Grid }
    public enum EInputType { Text = 0, Number, Email, Url, Password, Decimal }
    public enum ESelectListType { DropDown = 0, RadioList, SearchableDropDown }
    public enum ELabelType { Default = 0, Preformatted }
    public enum EPageType { Generic = 0, Settings, DeviceConfig, EventAction, EventTrigger }
    public enum EVerticalAlignment { Top = 0, Middle, Bottom }
    public enum EHorizontalAlignment { Left = 0, Center, Right }
    public enum EColSize { None = 0, One, Two, Three, Four, Five, Six, Seven, Eight, Nine, Ten, Eleven, Twelve, Thirteen, Fourteen, Fifteen, Sixteen }
}

namespace HomeSeer.Jui.Views
{
    /// <summary>Reads a view of the class its "type" names.</summary>
    public class ViewConverter : JsonConverter
    {
        public override bool CanWrite => false;
        public override bool CanConvert(Type objectType) => typeof(AbstractView).IsAssignableFrom(objectType);
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (reader.TokenType == JsonToken.Null) return null;
            var obj = JObject.Load(reader);
            var type = obj["type"]?.ToObject<EViewType>() ?? EViewType.Undefined;
            AbstractView view;
            switch (type)
            {
                case EViewType.Label: view = new LabelView(); break;
                case EViewType.Input: view = new InputView(); break;
                case EViewType.SelectList: view = new SelectListView(); break;
                case EViewType.Toggle: view = new ToggleView(); break;
                case EViewType.TimeSpan: view = new TimeSpanView(); break;
                case EViewType.NavigateButton: view = new NavigateButtonView(); break;
                case EViewType.Grid: view = new GridView(); break;
                default: throw new JsonSerializationException("Unknown view type " + obj["type"]);
            }
            serializer.Populate(obj.CreateReader(), view);
            return view;
        }
    }

    [JsonConverter(typeof(ViewConverter))]
    public abstract class AbstractView
    {
        [JsonProperty("id")] public string Id { get; set; } = "";
        /// <summary>The title shown with the view; it may hold markup (e.g. "&lt;b&gt;Parameters&lt;/b&gt;"), values are encoded.</summary>
        [JsonProperty("name")] public string Name { get; set; } = "";
        [JsonProperty("type")] public EViewType Type { get; protected set; }

        protected AbstractView(EViewType type)
        {
            Type = type;
        }

        protected AbstractView(string id, string name, EViewType type) : this(type)
        {
            if (string.IsNullOrWhiteSpace(id)) throw new ArgumentNullException(nameof(id), "A view needs an id.");
            Id = id;
            Name = name ?? "";
        }

        /// <summary>Ids may hold letters, digits, '-', '_' and '.'.</summary>
        [JsonIgnore] public bool IdContainsNonAllowedCharacters => Regex.IsMatch(Id ?? "", @"[^A-Za-z0-9\-_.]");

        /// <summary>The value as text, as the page posts it back.</summary>
        public virtual string GetStringValue() => null;

        /// <summary>Sets the value from the text a page posted.</summary>
        public virtual void UpdateValue(string value) => throw new InvalidOperationException($"View {Id} has no value.");

        /// <summary>A copy of this view holding the value posted for it.</summary>
        internal AbstractView WithValue(string value)
        {
            var copy = (AbstractView)JsonConvert.DeserializeObject(JsonConvert.SerializeObject(this), typeof(AbstractView));
            copy.UpdateValue(value);
            return copy;
        }

        public abstract string ToHtml(int indent = 0);

        protected static string E(string s) => WebUtility.HtmlEncode(s ?? "");

        protected static string Pad(int indent) => new string(' ', indent * 2);
    }

    public class LabelView : AbstractView
    {
        [JsonProperty("value")] public string Value { get; set; } = "";
        [JsonProperty("style")] public ELabelType LabelType { get; set; }

        internal LabelView() : base(EViewType.Label) { }

        public LabelView(string id, string name, string value = "") : base(id, name, EViewType.Label)
        {
            Value = value ?? "";
        }

        public override string GetStringValue() => Value;
        public override void UpdateValue(string value) => Value = value ?? "";

        public override string ToHtml(int indent = 0)
        {
            var text = LabelType == ELabelType.Preformatted ? "<pre>" + E(Value) + "</pre>" : E(Value);
            return Pad(indent) + $"<div class=\"jui-view jui-label\" id=\"{E(Id)}\">" +
                   (string.IsNullOrEmpty(Name) ? "" : $"<span class=\"jui-title\">{Name}</span> ") + $"<span class=\"jui-value\">{text}</span></div>\n";
        }
    }

    public class InputView : AbstractView
    {
        [JsonProperty("value")] public string Value { get; set; } = "";
        [JsonProperty("input_type")] public EInputType InputType { get; set; }

        internal InputView() : base(EViewType.Input) { }

        public InputView(string id, string name, EInputType type = EInputType.Text) : this(id, name, "", type) { }

        public InputView(string id, string name, string value, EInputType type = EInputType.Text) : base(id, name, EViewType.Input)
        {
            Value = value ?? "";
            InputType = type;
        }

        public override string GetStringValue() => Value;

        public override void UpdateValue(string value)
        {
            if (InputType == EInputType.Number && !string.IsNullOrEmpty(value) && !long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out _))
                throw new FormatException($"View {Id} takes a whole number, not '{value}'.");
            if (InputType == EInputType.Decimal && !string.IsNullOrEmpty(value) && !double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out _))
                throw new FormatException($"View {Id} takes a number, not '{value}'.");
            Value = value ?? "";
        }

        public override string ToHtml(int indent = 0)
        {
            string t;
            switch (InputType)
            {
                case EInputType.Number: case EInputType.Decimal: t = "number"; break;
                case EInputType.Email: t = "email"; break;
                case EInputType.Url: t = "url"; break;
                case EInputType.Password: t = "password"; break;
                default: t = "text"; break;
            }
            return Pad(indent) + $"<div class=\"jui-view jui-input\"><label for=\"{E(Id)}\">{Name}</label>" +
                   $"<input type=\"{t}\" class=\"form-control\" id=\"{E(Id)}\" name=\"{E(Id)}\" value=\"{E(Value)}\"></div>\n";
        }
    }

    public class SelectListView : AbstractView
    {
        [JsonProperty("options")] public List<string> Options { get; set; } = new List<string>();
        [JsonProperty("option_keys")] public List<string> OptionKeys { get; set; } = new List<string>();
        [JsonProperty("style")] public ESelectListType Style { get; set; }
        /// <summary>The index of the chosen option; -1 when none is chosen.</summary>
        [JsonProperty("selection")] public int Selection { get; set; } = -1;
        /// <summary>When true the posted value and GetStringValue are the option key, else the index.</summary>
        [JsonProperty("use_key")] public bool UseOptionKeyAsSelectionValue { get; set; }

        internal SelectListView() : base(EViewType.SelectList) { }

        public SelectListView(string id, string name, List<string> options, ESelectListType style = ESelectListType.DropDown, int selection = -1)
            : this(id, name, options, null, style, selection) { }

        public SelectListView(string id, string name, List<string> options, List<string> optionKeys, ESelectListType style = ESelectListType.DropDown, int selection = -1)
            : base(id, name, EViewType.SelectList)
        {
            Options = options ?? throw new ArgumentNullException(nameof(options));
            OptionKeys = optionKeys ?? Enumerable.Range(0, options.Count).Select(i => i.ToString(CultureInfo.InvariantCulture)).ToList();
            if (OptionKeys.Count != Options.Count) throw new ArgumentException("Options and option keys differ in number.");
            Style = style;
            Selection = selection;
        }

        public string GetSelectedOption() => Selection >= 0 && Selection < Options.Count ? Options[Selection] : null;
        public string GetSelectedOptionKey() => Selection >= 0 && Selection < OptionKeys.Count ? OptionKeys[Selection] : null;

        public override string GetStringValue() => UseOptionKeyAsSelectionValue ? GetSelectedOptionKey() : Selection.ToString(CultureInfo.InvariantCulture);

        public override void UpdateValue(string value)
        {
            if (UseOptionKeyAsSelectionValue)
            {
                Selection = OptionKeys.IndexOf(value);
                return;
            }
            if (!int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out var i) || i < -1 || i >= Options.Count)
                throw new FormatException($"View {Id} has no option '{value}'.");
            Selection = i;
        }

        public override string ToHtml(int indent = 0)
        {
            var sb = new StringBuilder();
            sb.Append(Pad(indent)).Append($"<div class=\"jui-view jui-select\"><label for=\"{E(Id)}\">{Name}</label>");
            sb.Append($"<select class=\"form-control\" id=\"{E(Id)}\" name=\"{E(Id)}\"{(Style == ESelectListType.SearchableDropDown ? " searchable" : "")}>");
            for (int i = 0; i < Options.Count; i++)
            {
                var v = UseOptionKeyAsSelectionValue ? OptionKeys[i] : i.ToString(CultureInfo.InvariantCulture);
                sb.Append($"<option value=\"{E(v)}\"{(i == Selection ? " selected" : "")}>{E(Options[i])}</option>");
            }
            return sb.Append("</select></div>\n").ToString();
        }
    }

    public class ToggleView : AbstractView
    {
        [JsonProperty("enabled")] public bool IsEnabled { get; set; }

        internal ToggleView() : base(EViewType.Toggle) { }

        public ToggleView(string id, string name, bool isEnabled = false) : base(id, name, EViewType.Toggle)
        {
            IsEnabled = isEnabled;
        }

        public override string GetStringValue() => IsEnabled.ToString();

        public override void UpdateValue(string value)
        {
            if (value == "1" || "on".Equals(value, StringComparison.OrdinalIgnoreCase)) IsEnabled = true;
            else if (value == "0" || "off".Equals(value, StringComparison.OrdinalIgnoreCase)) IsEnabled = false;
            else IsEnabled = bool.Parse(value);
        }

        public override string ToHtml(int indent = 0)
        {
            return Pad(indent) + $"<div class=\"jui-view jui-toggle\"><input type=\"checkbox\" id=\"{E(Id)}\" name=\"{E(Id)}\"{(IsEnabled ? " checked" : "")}>" +
                   $"<label for=\"{E(Id)}\">{Name}</label></div>\n";
        }
    }

    public class TimeSpanView : AbstractView
    {
        [JsonProperty("value")] public TimeSpan Value { get; set; }

        internal TimeSpanView() : base(EViewType.TimeSpan) { }

        public TimeSpanView(string id, string name, TimeSpan value = default(TimeSpan)) : base(id, name, EViewType.TimeSpan)
        {
            Value = value;
        }

        public override string GetStringValue() => Value.ToString("c", CultureInfo.InvariantCulture);
        public override void UpdateValue(string value) => Value = TimeSpan.Parse(value, CultureInfo.InvariantCulture);

        public override string ToHtml(int indent = 0)
        {
            return Pad(indent) + $"<div class=\"jui-view jui-timespan\"><label for=\"{E(Id)}\">{Name}</label>" +
                   $"<input type=\"text\" class=\"form-control\" id=\"{E(Id)}\" name=\"{E(Id)}\" value=\"{E(GetStringValue())}\" placeholder=\"d.hh:mm:ss\"></div>\n";
        }
    }

    public class NavigateButtonView : AbstractView
    {
        [JsonProperty("url")] public string Url { get; set; } = "";

        internal NavigateButtonView() : base(EViewType.NavigateButton) { }

        public NavigateButtonView(string id, string name, string url) : base(id, name, EViewType.NavigateButton)
        {
            Url = url ?? "";
        }

        public override string ToHtml(int indent = 0)
        {
            return Pad(indent) + $"<div class=\"jui-view jui-button\"><a class=\"btn btn-secondary\" id=\"{E(Id)}\" href=\"{E(Url)}\">{Name}</a></div>\n";
        }
    }

    /// <summary>One cell of a grid row: a view and its column widths from the smallest screen to the largest.</summary>
    public class GridItem
    {
        [JsonProperty("view")] public AbstractView View { get; set; }
        [JsonProperty("sizes")] public EColSize[] Sizes { get; set; } = new EColSize[0];
    }

    public class GridRow
    {
        [JsonProperty("items")] public List<GridItem> Items { get; set; } = new List<GridItem>();
        [JsonProperty("v_align")] public EVerticalAlignment VerticalAlignment { get; set; }
        [JsonProperty("h_align")] public EHorizontalAlignment HorizontalAlignment { get; set; }

        [JsonIgnore] public List<AbstractView> Views => Items.Select(i => i.View).ToList();

        public void AddItem(AbstractView view, EColSize extraSmall = EColSize.None, EColSize small = EColSize.None,
            EColSize medium = EColSize.None, EColSize large = EColSize.None, EColSize extraLarge = EColSize.None)
        {
            if (view == null) throw new ArgumentNullException(nameof(view));
            Items.Add(new GridItem { View = view, Sizes = new[] { extraSmall, small, medium, large, extraLarge } });
        }
    }

    /// <summary>A titled group of views laid out in rows of cells.</summary>
    public class GridView : AbstractView
    {
        private static readonly string[] Breakpoints = { "", "-sm", "-md", "-lg", "-xl" };

        [JsonProperty("rows")] public List<GridRow> Rows { get; set; } = new List<GridRow>();

        internal GridView() : base(EViewType.Grid) { }

        public GridView(string id, string name) : base(id, name, EViewType.Grid) { }

        public void AddRow(GridRow row) => Rows.Add(row ?? throw new ArgumentNullException(nameof(row)));

        /// <summary>Adds the view on a row of its own.</summary>
        public void AddView(AbstractView view)
        {
            var row = new GridRow();
            row.AddItem(view);
            AddRow(row);
        }

        [JsonIgnore] public List<AbstractView> Views => Rows.SelectMany(r => r.Items).Select(i => i.View).ToList();

        public override string ToHtml(int indent = 0)
        {
            var sb = new StringBuilder();
            sb.Append(Pad(indent)).Append($"<div class=\"jui-view jui-grid\" id=\"{E(Id)}\">");
            if (!string.IsNullOrEmpty(Name)) sb.Append($"<div class=\"jui-title\">{Name}</div>");
            sb.Append('\n');
            foreach (var row in Rows)
            {
                var align = $"align-items-{new[] { "start", "center", "end" }[(int)row.VerticalAlignment]} justify-content-{new[] { "start", "center", "end" }[(int)row.HorizontalAlignment]}";
                sb.Append(Pad(indent + 1)).Append($"<div class=\"row {align}\">\n");
                foreach (var item in row.Items)
                {
                    var cls = string.Join(" ", item.Sizes.Select((s, i) => s == EColSize.None ? null : $"col{Breakpoints[i]}-{(int)s}").Where(c => c != null));
                    sb.Append(Pad(indent + 2)).Append($"<div class=\"{(cls.Length == 0 ? "col" : cls)}\">\n");
                    sb.Append(item.View.ToHtml(indent + 3));
                    sb.Append(Pad(indent + 2)).Append("</div>\n");
                }
                sb.Append(Pad(indent + 1)).Append("</div>\n");
            }
            return sb.Append(Pad(indent)).Append("</div>\n").ToString();
        }
    }

    /// <summary>A page of views: a settings page, a device's config page or an event action's page.</summary>
    public class Page
    {
        [JsonProperty("id")] public string Id { get; set; } = "";
        [JsonProperty("name")] public string Name { get; set; } = "";
        [JsonProperty("type")] public EPageType Type { get; set; }
        [JsonProperty("views")] public List<AbstractView> Views { get; set; } = new List<AbstractView>();

        public Page()
        {
        }

        internal Page(string id, string name, EPageType type)
        {
            if (string.IsNullOrWhiteSpace(id)) throw new ArgumentNullException(nameof(id), "A page needs an id.");
            Id = id;
            Name = name ?? "";
            Type = type;
        }

        /// <summary>Builds empty pages (used as Page.Factory by the server).</summary>
        public static class Factory
        {
            public static Page CreateSettingPage(string id, string name) => new Page(id, name, EPageType.Settings);
            public static Page CreateDeviceConfigPage(string id, string name) => new Page(id, name, EPageType.DeviceConfig);
            public static Page CreateEventActionPage(string id, string name) => new Page(id, name, EPageType.EventAction);
        }

        public void AddView(AbstractView view)
        {
            if (view == null) throw new ArgumentNullException(nameof(view));
            if (ContainsViewWithId(view.Id)) throw new ArgumentException($"The page already holds a view with id {view.Id}.");
            Views.Add(view);
        }

        private IEnumerable<AbstractView> AllViews()
        {
            foreach (var v in Views)
            {
                yield return v;
                if (v is GridView g)
                    foreach (var inner in g.Views) yield return inner;
            }
        }

        /// <summary>The view with this id, also inside grids; null when there is none.</summary>
        public AbstractView GetViewById(string id) => AllViews().FirstOrDefault(v => v.Id == id);

        public T GetViewById<T>(string id) where T : AbstractView => GetViewById(id) as T;

        public bool ContainsViewWithId(string id) => AllViews().Any(v => v.Id == id);

        /// <summary>Adds a copy of the original view that holds the posted value (a page of changes).</summary>
        public void AddViewDelta(AbstractView originalView, string value)
        {
            if (originalView == null) throw new ArgumentNullException(nameof(originalView));
            Views.RemoveAll(v => v.Id == originalView.Id);
            Views.Add(originalView.WithValue(value));
        }

        public string ToJsonString() => JsonConvert.SerializeObject(this);

        public static Page FromJsonString(string json)
        {
            if (string.IsNullOrWhiteSpace(json)) throw new ArgumentNullException(nameof(json));
            return JsonConvert.DeserializeObject<Page>(json);
        }

        public string ToHtml()
        {
            var sb = new StringBuilder();
            sb.Append($"<div class=\"jui-page\" id=\"{WebUtility.HtmlEncode(Id)}\">\n");
            if (!string.IsNullOrEmpty(Name)) sb.Append($"  <h4 class=\"jui-page-title\">{Name}</h4>\n");
            foreach (var v in Views) sb.Append(v.ToHtml(1));
            return sb.Append("</div>\n").ToString();
        }
    }

    /// <summary>Builds a page, view by view (PageFactory.CreateSettingsPage(id, name).WithView(...).Page).</summary>
    public class PageFactory
    {
        public Page Page { get; }

        private PageFactory(Page page)
        {
            Page = page;
        }

        public static PageFactory CreateSettingsPage(string id, string name) => new PageFactory(Page.Factory.CreateSettingPage(id, name));
        public static PageFactory CreateDeviceConfigPage(string id, string name) => new PageFactory(Page.Factory.CreateDeviceConfigPage(id, name));
        public static PageFactory CreateEventActionPage(string id, string name) => new PageFactory(Page.Factory.CreateEventActionPage(id, name));

        /// <summary>
        /// This stub gives only the general WithView, while the SDK's PageFactory also has a
        /// builder for each kind of view, such as WithLabel, WithInput and WithToggle.
        /// </summary>
        public PageFactory WithView(AbstractView view)
        {
            Page.AddView(view);
            return this;
        }
    }

    /// <summary>The settings pages of a plugin.</summary>
    public class SettingsCollection : IEnumerable<Page>
    {
        private readonly List<Page> _pages = new List<Page>();

        public SettingsCollection()
        {
        }

        public SettingsCollection(IEnumerable<Page> pages)
        {
            foreach (var p in pages) Add(p);
        }

        [JsonIgnore] public int Count => _pages.Count;

        public Page this[int index] => _pages[index];

        public Page this[string pageId] => _pages.FirstOrDefault(p => p.Id == pageId) ?? throw new KeyNotFoundException($"No page with id {pageId}.");

        public void Add(Page page)
        {
            if (page == null) throw new ArgumentNullException(nameof(page));
            if (ContainsPageId(page.Id)) throw new ArgumentException($"A page with id {page.Id} is already there.");
            _pages.Add(page);
        }

        public bool ContainsPageId(string pageId) => _pages.Any(p => p.Id == pageId);

        public string ToJsonString() => JsonConvert.SerializeObject(this);

        public static SettingsCollection FromJsonString(string json)
        {
            if (string.IsNullOrWhiteSpace(json)) throw new ArgumentNullException(nameof(json));
            return JsonConvert.DeserializeObject<SettingsCollection>(json);
        }

        public string ToHtml() => string.Concat(_pages.Select(p => p.ToHtml()));

        public IEnumerator<Page> GetEnumerator() => _pages.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
