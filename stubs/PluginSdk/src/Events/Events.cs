// Stand-in for the plugin SDK: event data the host hands out, and the plugin side of event actions.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using HomeSeer.Jui.Views;
using Newtonsoft.Json;

namespace HomeSeer.PluginSdk.Events
{
    /// <summary>A trigger or action of a plugin inside an event: which one, and its saved data.</summary>
    public class TrigActInfo
    {
        public int evRef { get; set; }
        public int UID { get; set; }
        public int TANumber { get; set; }
        public int SubTANumber { get; set; } = -1;
        public byte[] DataIn { get; set; }
    }

    public class EventTriggerGroupData
    {
        public int GroupNumber { get; set; }
        public string[] Triggers { get; set; }
    }

    public class EventData
    {
        public int Event_Ref { get; set; }
        public string Event_Name { get; set; } = "";
        public string Event_Type { get; set; } = "";
        public int GroupID { get; set; }
        public string GroupName { get; set; } = "";
        public string UserNote { get; set; } = "";
        public DateTime Last_Triggered { get; set; }
        public TimeSpan Retrigger_Delay { get; set; }
        public int Trigger_Count { get; set; }
        public int Trigger_Group_Count { get; set; }
        public EventTriggerGroupData[] Trigger_Groups { get; set; }
        public int Action_Count { get; set; }
        public string[] Actions { get; set; }
        public bool Flag_Enabled { get; set; }
        public bool Flag_Delayed_Event { get; set; }
        public bool Flag_Delete_After_Trigger { get; set; }
        public bool Flag_Do_Not_Log { get; set; }
        public bool Flag_Include_in_Powerfail { get; set; }
        public bool Flag_Priority_Event { get; set; }
        public bool Flag_Security { get; set; }
        public bool FlagVoiceCommand { get; set; }
        public bool FlagAlexaDiscoveryEnabled { get; set; }
        public bool FlagGoogleDiscoveryEnabled { get; set; }
    }

    public class EventGroupData
    {
        public int GroupID { get; set; }
        public string GroupName { get; set; } = "";
        public int Global_Actions_Count { get; set; }
        public string[] Global_Actions { get; set; }
        public int Global_Conditions_Count { get; set; }
        public string[] Global_Conditions { get; set; }
    }

    /// <summary>
    /// An action a plugin offers to events. Its settings are the values of the views on ConfigPage,
    /// saved as Data and given back to the constructor when the host asks for the action again.
    /// </summary>
    public abstract class AbstractActionType2
    {
        public int Id { get; private set; }
        public int SubTypeNumber { get; private set; } = -1;
        public int EventRef { get; private set; }
        public Page ConfigPage { get; protected set; }
        protected ActionTypeCollection.IActionTypeListener ActionListener { get; private set; }
        protected bool LogDebug { get; set; }

        /// <summary>Unique per event and action, so views of two actions on one page do not clash.</summary>
        public string PageId => $"{EventRef}-{Id}" + (SubTypeNumber >= 0 ? "-" + SubTypeNumber : "");

        public string Name => GetName();

        /// <summary>The values of the configuration views, as saved with the event.</summary>
        public byte[] Data => Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(GetViewValues()));

        protected AbstractActionType2()
        {
        }

        protected AbstractActionType2(int id, int subTypeNumber, int eventRef, byte[] dataIn, ActionTypeCollection.IActionTypeListener listener, bool logDebug = false)
        {
            Id = id;
            SubTypeNumber = subTypeNumber;
            EventRef = eventRef;
            ActionListener = listener;
            LogDebug = logDebug;
            OnInstantiateAction(ParseData(dataIn));
        }

        protected AbstractActionType2(int id, int eventRef, byte[] dataIn, ActionTypeCollection.IActionTypeListener listener, bool logDebug = false)
            : this(id, -1, eventRef, dataIn, listener, logDebug)
        {
        }

        private static Dictionary<string, string> ParseData(byte[] dataIn)
        {
            if (dataIn == null || dataIn.Length == 0) return new Dictionary<string, string>();
            return JsonConvert.DeserializeObject<Dictionary<string, string>>(Encoding.UTF8.GetString(dataIn)) ?? new Dictionary<string, string>();
        }

        private Dictionary<string, string> GetViewValues()
        {
            var values = new Dictionary<string, string>();
            if (ConfigPage == null) return values;
            foreach (var v in ConfigPage.Views.SelectMany(v => v is GridView g ? g.Views : new List<AbstractView> { v }))
            {
                var s = v.GetStringValue();
                if (s != null && !(v is LabelView)) values[v.Id] = s;
            }
            return values;
        }

        protected abstract string GetName();
        protected abstract void OnInstantiateAction(Dictionary<string, string> viewIdValuePairs);
        public abstract bool IsFullyConfigured();
        protected abstract bool OnConfigItemUpdate(AbstractView configViewChange);
        public abstract string GetPrettyString();
        public abstract bool OnRunAction();
        public abstract bool ReferencesDeviceOrFeature(int devOrFeatRef);

        /// <summary>
        /// Applies the posted values (view id to value): each one the action accepts is kept, then the
        /// page is built again from the kept values. True when every change was accepted.
        /// </summary>
        public bool ProcessPostUi(Dictionary<string, string> changes)
        {
            var values = GetViewValues();
            var all = true;
            foreach (var c in changes)
            {
                var view = ConfigPage?.GetViewById(c.Key);
                if (view == null) continue;
                AbstractView changed;
                try { changed = view.WithValue(c.Value); }
                catch (FormatException) { all = false; continue; }
                if (OnConfigItemUpdate(changed)) values[c.Key] = c.Value;
                else all = false;
            }
            OnInstantiateAction(values);
            return all;
        }

        public string ToHtml() => ConfigPage?.ToHtml() ?? "";
    }

    /// <summary>The action types of a plugin, made into objects from the host's TrigActInfo.</summary>
    public class ActionTypeCollection
    {
        /// <summary>What an action may call back on its plugin.</summary>
        public interface IActionTypeListener
        {
        }

        private readonly List<Type> _types = new List<Type>();
        private readonly IActionTypeListener _listener;

        public ActionTypeCollection(IActionTypeListener listener)
        {
            _listener = listener;
        }

        public int Count => _types.Count;

        public void AddActionType(Type actionType)
        {
            if (actionType == null || !typeof(AbstractActionType2).IsAssignableFrom(actionType) || actionType.IsAbstract)
                throw new ArgumentException("An action type must be a class derived from AbstractActionType2.", nameof(actionType));
            if (_types.Contains(actionType)) throw new ArgumentException($"{actionType.Name} is already added.", nameof(actionType));
            _types.Add(actionType);
        }

        /// <summary>Action type numbers start at 1, in the order the types were added.</summary>
        public string GetName(int actionNumber)
        {
            var t = TypeOf(actionNumber);
            return ((AbstractActionType2)Activator.CreateInstance(t, true)).Name;
        }

        public AbstractActionType2 GetObjectFromActInfo(TrigActInfo info)
        {
            var t = TypeOf(info.TANumber);
            var ctor = t.GetConstructor(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance, null,
                new[] { typeof(int), typeof(int), typeof(int), typeof(byte[]), typeof(IActionTypeListener) }, null);
            if (ctor != null)
                return (AbstractActionType2)ctor.Invoke(new object[] { info.TANumber, info.SubTANumber, info.evRef, info.DataIn, _listener });
            ctor = t.GetConstructor(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance, null,
                new[] { typeof(int), typeof(int), typeof(byte[]), typeof(IActionTypeListener), typeof(bool) }, null);
            if (ctor == null) throw new MissingMethodException(t.Name, "constructor(id, eventRef, dataIn, listener, logDebug)");
            return (AbstractActionType2)ctor.Invoke(new object[] { info.TANumber, info.evRef, info.DataIn, _listener, false });
        }

        private Type TypeOf(int actionNumber)
        {
            if (actionNumber < 1 || actionNumber > _types.Count) throw new ArgumentOutOfRangeException(nameof(actionNumber), $"No action type {actionNumber}.");
            return _types[actionNumber - 1];
        }
    }
}
