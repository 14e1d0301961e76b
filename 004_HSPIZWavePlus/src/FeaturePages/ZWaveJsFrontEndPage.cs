/*
 * Builds a page that embeds the Z-Wave JS web interface for each enabled network that has the
 * front end shown, with one tab per network. The load-page request carries the browser's host
 * name. LoadPage passes it to BuildHtmlPageBody, which writes the tab headers and then the
 * matching panes, and then asks the page to initialise tooltips. Request errors are logged and
 * shown as a warning popup.
 */
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using System;
using System.Collections.Generic;
using System.Text;

namespace HSPI_ZWavePlus.FeaturePages
{
    class ZWaveJsFrontEndPage : AbstractFeaturePage
    {
        static Controller _controller = Controller.GetInstance();
        private const string LoadPageKey = "load-page";

        public override string FileName { get; set; } = "zwavejs-frontend.html";
        public override string Title { get; set; } = "Z-Wave JS Front‑End";

        public ZWaveJsFrontEndPage()
        {
            RegisterRequestCallback(LoadPageKey, LoadPage);
        }

        private JsonResponse LoadPage(JsonRequest request)
        {
            PageActionResponse result = new PageActionResponse(request);
            var pageActions = new List<FeaturePageAction>();

            try
            {
                LoadFrontendJsonRequest req = new LoadFrontendJsonRequest(request);
                pageActions.Add(new FeaturePageAction("set_html", "#page-body", BuildHtmlPageBody(req.Hostname)));
                pageActions.Add(new FeaturePageAction("init_tooltips", ""));
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                pageActions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            result.PageActions = pageActions;

            return result;
        }

        private string BuildHtmlPageBody(string hostname)
        {
             var sb = new StringBuilder();

            sb.AppendLine("<ul class=\"nav nav-tabs hs-tabs\" role=\"tablist\">");
            // The first shown network gets the active tab. Hidden networks do not use up the flag,
            // so if the first enabled network is hidden the second one becomes active. The same
            // rule is applied again for the panes so header and pane agree; with no shown network
            // both containers stay empty.
            bool first = true;
            foreach (var network in _controller.EnabledNetworkControllers)
            {
                if ( network.ShowZWaveJsFrontEnd )
                {
                    sb.AppendLine(BuildHtmlNetworkTabHeader(network, first));
                    first = false;
                }
            }
            sb.AppendLine("</ul>");

            sb.AppendLine("<div class=\"tab-content card pt-2\">");
            first = true;
            foreach (var network in _controller.EnabledNetworkControllers)
            {
                if ( network.ShowZWaveJsFrontEnd )
                {
                    sb.AppendLine(BuildHtmlNetworkTabContent(network, first, hostname));
                    first = false;
                }
            }
            sb.AppendLine("</div>");

            return sb.ToString();
        }

        private string BuildHtmlNetworkTabHeader(NetworkController network, bool active)
        {
            var sb = new StringBuilder();

            sb.AppendLine("<li class=\"nav-item\">");
            // The link href and aria-controls point at "network-tab-md-" plus the network Id,
            // which is the id BuildHtmlNetworkTabContent gives the pane. The tooltip shows the hex
            // home ID.
            sb.AppendLine("  <a class=\"nav-link "+ (active ? "active" : "") + "\" id=\"network-tab-" + network.Id + "\" data-toggle=\"tab\" href=\"#network-tab-md-" +network.Id + "\" role=\"tab\" aria-controls=\"network-tab-md-" +network.Id + "\" aria-selected=\"" + (active ? "true" : "false") + "\" data-tooltip=\"tooltip\" data-placement=\"top\" title=\"Home ID: " + network.ZWaveHomeIdAsHex + "\">" + network.FriendlyName + "</a>");
            sb.AppendLine("</li>");

            return sb.ToString();
        }

        private string BuildHtmlNetworkTabContent(NetworkController network, bool active, string hostname)
        {
            var sb = new StringBuilder();

            string controllerAddress = hostname;
            int serverPort = network.ZWaveJsUiPort;

            if ( network.ZWaveJsExternal && !String.IsNullOrEmpty(network.ZWaveJsIpAddress) )
            {
                controllerAddress = network.ZWaveJsIpAddress;
            }

            sb.AppendLine("<div class=\"zwavejs-frontend tab-pane fade " + (active ? "show active" : "") + "\" id=\"network-tab-md-" + network.Id + "\" role=\"tabpanel\">");
            sb.AppendLine(String.Format("  <iframe src=\"http://{0}:{1}\" allowTransparency=\"true\" scrolling=\"yes\" frameborder=\"0\"></iframe>", controllerAddress, serverPort));
            sb.AppendLine("</div>");

            return sb.ToString();
        }
    }
}
