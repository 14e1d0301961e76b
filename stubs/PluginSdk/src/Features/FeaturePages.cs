// Stand-in for the plugin SDK: the feature-page framework (JSON post-backs dispatched by request key).
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace HomeSeer.PluginSdk.Features
{
    /// <summary>A JSON object posted by a plugin's page; its "request" key names what is asked for.</summary>
    public class JsonRequest
    {
        public const string RequestKey = "request";

        internal readonly JObject JsonObject;

        public JsonRequest()
        {
            JsonObject = new JObject();
        }

        /// <summary>A copy of another request, for the typed views over it.</summary>
        public JsonRequest(JsonRequest request)
        {
            JsonObject = request == null ? throw new ArgumentNullException(nameof(request)) : (JObject)request.JsonObject.DeepClone();
        }

        protected JsonRequest(JObject data)
        {
            JsonObject = data;
        }

        public static JsonRequest FromJson(string json)
        {
            if (string.IsNullOrWhiteSpace(json)) throw new ArgumentNullException(nameof(json), "The post holds no data.");
            var token = JsonConvert.DeserializeObject<JToken>(json, new JsonSerializerSettings { DateParseHandling = DateParseHandling.None });
            if (!(token is JObject o)) throw new FormatException("The post is not a JSON object.");
            if (o[RequestKey] == null) throw new KeyNotFoundException($"{RequestKey} key not found in data");
            return new JsonRequest(o);
        }

        public string Request
        {
            get => Get(RequestKey);
            set => Put(RequestKey, value);
        }

        public bool Contains(string key) => JsonObject[key] != null;

        /// <summary>The value as text (objects and arrays as JSON); null when the key is missing.</summary>
        public string Get(string key)
        {
            var t = JsonObject[key];
            if (t == null || t.Type == JTokenType.Null) return null;
            return t is JValue v ? Convert.ToString(v.Value, System.Globalization.CultureInfo.InvariantCulture) : t.ToString(Formatting.None);
        }

        public void Put(string key, string value) => JsonObject[key] = value;

        public string ToJson() => JsonObject.ToString(Formatting.None);
    }

    /// <summary>A page of a plugin that answers its post-backs through callbacks registered per request key.</summary>
    public abstract class AbstractFeaturePage
    {
        private readonly Dictionary<string, Func<JsonRequest, JsonResponse>> _callbacks = new Dictionary<string, Func<JsonRequest, JsonResponse>>();

        public abstract string Title { get; set; }
        public abstract string FileName { get; set; }

        protected void RegisterRequestCallback(string requestKey, Func<JsonRequest, JsonResponse> callback)
        {
            if (string.IsNullOrWhiteSpace(requestKey)) throw new ArgumentNullException(nameof(requestKey));
            _callbacks[requestKey] = callback ?? throw new ArgumentNullException(nameof(callback));
        }

        /// <summary>Runs the callback the request names and answers with its JSON, or with a JSON error.</summary>
        public virtual string PostBackProc(string data, string user, int userRights)
        {
            JsonRequest request;
            try
            {
                request = JsonRequest.FromJson(data);
            }
            catch (Exception ex)
            {
                return JsonError.CreateJson(ex.Message);
            }
            if (!_callbacks.TryGetValue(request.Request ?? "", out var callback))
                return JsonError.CreateJson($"Unknown request {request.Request} for page {FileName}");
            var response = callback(request);
            return response == null ? JsonError.CreateJson($"No response to {request.Request}") : response.ToJson();
        }
    }
}

namespace HomeSeer.PluginSdk.Features.Responses
{
    /// <summary>The answer to a JsonRequest: the request's key, a "response" text and any other keys.</summary>
    public class JsonResponse : JsonRequest
    {
        public const string ResponseKey = "response";

        public JsonResponse(JsonRequest request, string response = "") : base(new JObject())
        {
            if (request?.Request != null) Request = request.Request;
            Response = response ?? "";
        }

        public string Response
        {
            get => Get(ResponseKey);
            set => Put(ResponseKey, value);
        }

        /// <summary>Adds a key whose value is JSON, not text.</summary>
        protected void PutJson(string key, JToken value) => JsonObject[key] = value;
    }

    public static class JsonError
    {
        /// <summary>{"error": message}</summary>
        public static string CreateJson(string message) => new JObject { ["error"] = message ?? "" }.ToString(Formatting.None);
    }
}

namespace HomeSeer.PluginSdk.Features.Responses.PageActions
{
    /// <summary>A response that tells the page what to do, action by action.</summary>
    public class PageActionResponse : JsonResponse
    {
        public const string PageActionsKey = "page_actions";

        public PageActionResponse(JsonRequest request) : base(request)
        {
        }

        public List<FeaturePageAction> PageActions
        {
            get => JsonObject[PageActionsKey] is JArray a ? a.ToObject<List<FeaturePageAction>>() : new List<FeaturePageAction>();
            set => PutJson(PageActionsKey, JArray.FromObject(value ?? new List<FeaturePageAction>()));
        }
    }

    /// <summary>One thing for the page to do, e.g. ("set_html", "#list", html), ("show", "#alert"), ("callback", ms, json).</summary>
    public class FeaturePageAction
    {
        [JsonProperty("action")] public string Action { get; set; }
        [JsonProperty("selector")] public string Selector { get; set; }
        [JsonProperty("value")] public string Value { get; set; }

        public FeaturePageAction()
        {
        }

        public FeaturePageAction(string action, string selector = "", string value = "")
        {
            if (string.IsNullOrWhiteSpace(action)) throw new ArgumentNullException(nameof(action));
            Action = action;
            Selector = selector ?? "";
            Value = value ?? "";
        }
    }

    /// <summary>Asks the page to post the given request again after a delay (ms).</summary>
    public class CallbackPageAction : FeaturePageAction
    {
        public CallbackPageAction(string requestJson, int delayMs) : base("callback", delayMs.ToString(System.Globalization.CultureInfo.InvariantCulture), requestJson)
        {
        }
    }
}
