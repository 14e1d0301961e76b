using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using Newtonsoft.Json.Linq;
using Xunit;

namespace HomeSeer.PluginSdk.Tests
{
    public class LampsPage : AbstractFeaturePage
    {
        public override string Title { get; set; } = "Lamps";
        public override string FileName { get; set; } = "lamps.html";

        public LampsPage()
        {
            RegisterRequestCallback("load", request =>
            {
                var result = new PageActionResponse(request);
                var next = new JsonRequest { Request = "status" };
                result.PageActions = new List<FeaturePageAction>
                {
                    new FeaturePageAction("set_text", "#name", request.Get("name")),
                    new CallbackPageAction(next.ToJson(), 500),
                };
                return result;
            });
        }
    }

    public class FeaturePageTests
    {
        [Fact]
        public void PostBackRunsTheCallbackTheRequestNames()
        {
            var json = JObject.Parse(new LampsPage().PostBackProc("{\"request\":\"load\",\"name\":\"Hall\"}", "admin", 1));

            Assert.Equal("load", (string)json["request"]);
            var actions = (JArray)json["page_actions"];
            Assert.Equal("Hall", (string)actions[0]["value"]);
            Assert.Equal("callback", (string)actions[1]["action"]);
            Assert.Equal("500", (string)actions[1]["selector"]);
            Assert.Equal("status", (string)JObject.Parse((string)actions[1]["value"])["request"]);
        }

        [Fact]
        public void UnknownOrMalformedRequestsGiveAJsonError()
        {
            var page = new LampsPage();
            Assert.Contains("Unknown request nope", (string)JObject.Parse(page.PostBackProc("{\"request\":\"nope\"}", "admin", 1))["error"]);
            Assert.NotNull(JObject.Parse(page.PostBackProc("{\"name\":\"x\"}", "admin", 1))["error"]);
            Assert.NotNull(JObject.Parse(page.PostBackProc("not json", "admin", 1))["error"]);
        }
    }
}
