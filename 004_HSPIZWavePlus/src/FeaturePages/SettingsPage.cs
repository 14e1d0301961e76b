/*
 * Serves the plugin's settings page as a set of named JSON request handlers, each of which answers
 * with a list of FeaturePageAction objects built from an action name, a CSS selector and a value.
 * The constructor maps each request key to its handler. LoadPage builds one tab per network held
 * by the shared static Controller, plus a Logging tab, and then fills each tab through follow-up
 * actions aimed at element ids that end in the network id. The network handlers look up a
 * NetworkController by the id in the request, change its state or settings, and answer with a
 * popup plus refreshed parts of that network's tab. Every handler catches any exception, logs it,
 * and returns it as a warning popup instead of failing the response.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using HomeSeer.PluginSdk.Features;
using HomeSeer.PluginSdk.Features.Responses;
using HomeSeer.PluginSdk.Features.Responses.PageActions;
using HSPI_ZWavePlus.Util;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// The class keeps only one field of its own, the static _controller. Everything it renders is
    /// read at request time from that controller, its NetworkController objects and the static
    /// Logger, so two requests always see the current state rather than a cached copy.
    /// </summary>
    internal class SettingsPage : AbstractFeaturePage
    {
        #region Constants

        // Responses to Page Requests
        private const string LoadPageKey = "load-page";
        // ZWave JS tab
        private const string DisableNetworkKey = "disable-network";
        /// <summary>
        /// Each key string must match the request name the page's script sends, because the
        /// constructor registers the handlers under exactly these values. Renaming one side without
        /// the other leaves that request with no handler from this class.
        /// </summary>
        private const string EnableNetworkKey = "enable-network";
        private const string RestartNetworkKey = "restart-network";
        private const string DeleteNetworkKey = "delete-network";
        /// <summary>
        /// Its handler only re-renders the interface fields for the chosen type and stores nothing,
        /// so switching the drop-down back and forth changes no settings.
        /// </summary>
        private const string ChangeInterfaceConnectionTypeKey = "change-interface-connection-type";
        /// <summary>
        /// Its handler stores the interface type, the serial port or URL and the six security keys,
        /// then restarts the network unless the network is disabled.
        /// </summary>
        private const string SaveInterfaceSettingsKey = "save-interface-settings";
        /// <summary>
        /// Its handler covers the external flag, IP address, ports, friendly name and front-end
        /// visibility, and restarts only when a connection-related value changed.
        /// </summary>
        private const string SaveZWaveJsSettingsKey = "save-zwavejs-settings";
        // Logging tab
        private const string SaveLoggingSettingsKey = "save-logging-settings";
        // Import keys button
        private const string ImportSecurityKeysKey = "import-security-keys";

        #endregion

        #region Properties

        /// <summary>
        /// Both properties override the base class members and are set once, when the object is
        /// constructed.
        /// </summary>
        public override string FileName { get; set; } = "settings.html";
        public override string Title { get; set; } = "Settings";

        #endregion

        #region Constructor

        /// <summary>
        /// The key strings and the handler names are the only link between the page and this code.
        /// One handler is registered per key, and every handler has the same
        /// JsonRequest-to-JsonResponse shape.
        /// </summary>
        public SettingsPage()
        {
            // Page initialization event
            RegisterRequestCallback(LoadPageKey, LoadPage);

            // ZWave JS Tab specific callbacks
            RegisterRequestCallback(DisableNetworkKey, DisableZWaveJS);
            RegisterRequestCallback(EnableNetworkKey, EnableZWaveJS);
            RegisterRequestCallback(RestartNetworkKey, RestartZWaveJS);
            RegisterRequestCallback(DeleteNetworkKey, DeleteZWaveJS);
            RegisterRequestCallback(ChangeInterfaceConnectionTypeKey, ChangeInterfaceConnectionType);
            RegisterRequestCallback(SaveInterfaceSettingsKey, SaveInterfaceSettings);
            // The import key sits with the network tab handlers because its handler writes into
            // that tab's security key fields for one network.
            RegisterRequestCallback(ImportSecurityKeysKey, ImportSecurityKeys);
            RegisterRequestCallback(SaveZWaveJsSettingsKey, SaveZWaveJsSettings);
            // Logging Tab callback
            RegisterRequestCallback(SaveLoggingSettingsKey, SaveLoggingSettings);
        }
        #endregion

        #region GetPageActions functions

        /// <summary>
        /// Picks one of four status texts and places it in the network's status div, then asks the
        /// page to initialise tooltips. The checks run in a fixed order, so a disabled network
        /// always reports "disabled", even if its client flag is still set.
        /// </summary>
        private List<FeaturePageAction> GetPageActionsForStatusUpdate(NetworkController network)
        {
            var actions = new List<FeaturePageAction>();
            string status;
            // Disabled is tested first, so neither the client flag nor the interface settings are
            // consulted for a disabled network.
            if (network.Disabled)
            {
                status = "Z-Wave network is disabled.";
            }
            else if (!network.ZWaveJsClientInitialized)
            {
                // The missing-settings text applies only to a local (non-external) server whose
                // interface settings are not set. An external server, or a local one with
                // settings, that has no initialised client gets the generic failure text.
                if (!network.ZWaveJsExternal && !network.ZWaveJsUi.IsInterfaceSettingsSet())
                {
                    status = "Z-Wave interface settings are not set, set them above and save.";
                }
                else
                {
                    status = "Z-Wave interface failed to start or the plugin failed to connect to Z-Wave JS server. Check the logs for more information.";
                }
            }
            else
            {
                // The Home ID is shown exactly as the controller's hex string property returns it.
                status = "Plugin is connected to the Z-Wave JS server (Home ID = " + network.ZWaveHomeIdAsHex + ")";
            }
            // The status div is created by BuildHtmlZWaveJSSettings, so this action has an element
            // to fill only after that HTML has been placed on the page.
            actions.Add(new FeaturePageAction("set_html", "#status-div-" + network.Id, status));

            // Initialize tooltips
            actions.Add(new FeaturePageAction("init_tooltips", "", null));
            return actions;
        }

        /// <summary>
        /// Fills the six security key fields from the stored keys, then resolves the connection
        /// type and shows the matching controls. The type and port come either from stored settings
        /// or from an unsaved change request, which lets the same routine preview a choice before
        /// it is saved.
        /// </summary>
        private List<FeaturePageAction> GetPageActionsForInterfaceSettingsUpdate(NetworkController network, ZWave.EInterfaceConnectionType ifaceConType, string selectedPort)
        {
            var actions = new List<FeaturePageAction>();

            // Security Keys
            string s2un = "";
            string s2au = "";
            string s2ac = "";
            string s0 = "";
            string lr_s2au = "";
            string lr_s2ac = "";
            // The six strings start as empty and are filled through ref. Any key that
            // GetSecurityKeys leaves unchanged stays empty and reaches the page as an empty field.
            network.ZWaveJsUi.GetSecurityKeys(ref s2un, ref s2au, ref s2ac, ref s0, ref lr_s2au, ref lr_s2ac);

            // Each key gets the same three steps: the field value, the same value again through
            // set_data_orig, and the label's active class only when the key is non-empty. For
            // example, an empty s0 key leaves the s0 label without that class.
            actions.Add(new FeaturePageAction("set_value", "#sec-key-s2un-" + network.Id, s2un));
            actions.Add(new FeaturePageAction("set_data_orig", "#sec-key-s2un-" + network.Id, s2un));
            if (!string.IsNullOrEmpty(s2un))
            {
                actions.Add(new FeaturePageAction("add_class", "#sec-key-s2un-label-" + network.Id, "active"));
            }

            actions.Add(new FeaturePageAction("set_value", "#sec-key-s2au-" + network.Id, s2au));
            actions.Add(new FeaturePageAction("set_data_orig", "#sec-key-s2au-" + network.Id, s2au));
            if (!string.IsNullOrEmpty(s2au))
            {
                actions.Add(new FeaturePageAction("add_class", "#sec-key-s2au-label-" + network.Id, "active"));
            }

            actions.Add(new FeaturePageAction("set_value", "#sec-key-s2ac-" + network.Id, s2ac));
            actions.Add(new FeaturePageAction("set_data_orig", "#sec-key-s2ac-" + network.Id, s2ac));
            if (!string.IsNullOrEmpty(s2ac))
            {
                actions.Add(new FeaturePageAction("add_class", "#sec-key-s2ac-label-" + network.Id, "active"));
            }

            actions.Add(new FeaturePageAction("set_value", "#sec-key-s0-" + network.Id, s0));
            actions.Add(new FeaturePageAction("set_data_orig", "#sec-key-s0-" + network.Id, s0));
            if (!string.IsNullOrEmpty(s0))
            {
                actions.Add(new FeaturePageAction("add_class", "#sec-key-s0-label-" + network.Id, "active"));
            }

            actions.Add(new FeaturePageAction("set_value", "#sec-key-lr-s2au-" + network.Id, lr_s2au));
            actions.Add(new FeaturePageAction("set_data_orig", "#sec-key-lr-s2au-" + network.Id, lr_s2au));
            if (!string.IsNullOrEmpty(lr_s2au))
            {
                actions.Add(new FeaturePageAction("add_class", "#sec-key-lr-s2au-label-" + network.Id, "active"));
            }

            actions.Add(new FeaturePageAction("set_value", "#sec-key-lr-s2ac-" + network.Id, lr_s2ac));
            actions.Add(new FeaturePageAction("set_data_orig", "#sec-key-lr-s2ac-" + network.Id, lr_s2ac));
            if (!string.IsNullOrEmpty(lr_s2ac))
            {
                actions.Add(new FeaturePageAction("add_class", "#sec-key-lr-s2ac-label-" + network.Id, "active"));
            }

            if (ifaceConType == ZWave.EInterfaceConnectionType.Unknown)
            {
                if (selectedPort != null && selectedPort.Contains("://"))
                {
                    ifaceConType = ZWave.EInterfaceConnectionType.Network;
                }
                else
                {
                    ifaceConType = ZWave.EInterfaceConnectionType.SerialPort;
                }
            }
            // Connection Type
            switch (ifaceConType)
            {
                // The Z-NET case fills and shows the Z-NET select and also shows the URL field,
                // holding selectedPort but made read-only. The URL can then be changed only by
                // picking a Z-NET entry.
                case ZWave.EInterfaceConnectionType.ZNet:
                    actions.Add(new FeaturePageAction("set_html", "#znet-div-" + network.Id, BuildZNetSelect(network, selectedPort)));
                    actions.Add(new FeaturePageAction("init_select", "#znet-" + network.Id, null));
                    actions.Add(new FeaturePageAction("set_value", "#connection-type-" + network.Id, "znet"));
                    actions.Add(new FeaturePageAction("init_select", "#connection-type-" + network.Id, null));
                    actions.Add(new FeaturePageAction("set_value", "#network-url-" + network.Id, selectedPort));
                    actions.Add(new FeaturePageAction("add_prop", "#network-url-" + network.Id, "readonly"));
                    actions.Add(new FeaturePageAction("add_class", "#network-url-label-" + network.Id, "active"));
                    actions.Add(new FeaturePageAction("hide", "#serial-port-div-" + network.Id, null));
                    actions.Add(new FeaturePageAction("show", "#network-url-div-" + network.Id, null));
                    actions.Add(new FeaturePageAction("show", "#znet-div-" + network.Id, null));
                    break;
                // In the Network case the URL field is editable and the Z-NET and serial
                // containers are hidden. The serial div is not rebuilt here and keeps whatever
                // HTML it last held.
                case ZWave.EInterfaceConnectionType.Network:
                    actions.Add(new FeaturePageAction("set_value", "#connection-type-" + network.Id, "network"));
                    actions.Add(new FeaturePageAction("init_select", "#connection-type-" + network.Id, null));
                    actions.Add(new FeaturePageAction("set_value", "#network-url-" + network.Id, selectedPort));
                    actions.Add(new FeaturePageAction("remove_prop", "#network-url-" + network.Id, "readonly"));
                    actions.Add(new FeaturePageAction("add_class", "#network-url-label-" + network.Id, "active"));
                    actions.Add(new FeaturePageAction("hide", "#serial-port-div-" + network.Id, null));
                    actions.Add(new FeaturePageAction("show", "#network-url-div-" + network.Id, null));
                    actions.Add(new FeaturePageAction("hide", "#znet-div-" + network.Id, null));
                    break;
                // The Internal case shows a disabled, pre-filled serial select and clears the URL
                // field, so a URL left over from a network type is not kept in the form.
                case ZWave.EInterfaceConnectionType.Internal:
                    actions.Add(new FeaturePageAction("set_html", "#serial-port-div-" + network.Id, BuildSerialPortSelectForInternalInterface(network)));
                    actions.Add(new FeaturePageAction("init_select", "#serial-port-" + network.Id, null));
                    actions.Add(new FeaturePageAction("set_value", "#connection-type-" + network.Id, "internal"));
                    actions.Add(new FeaturePageAction("init_select", "#connection-type-" + network.Id, null));
                    actions.Add(new FeaturePageAction("set_value", "#network-url-" + network.Id, ""));
                    actions.Add(new FeaturePageAction("show", "#serial-port-div-" + network.Id, null));
                    actions.Add(new FeaturePageAction("hide", "#network-url-div-" + network.Id, null));
                    actions.Add(new FeaturePageAction("hide", "#znet-div-" + network.Id, null));
                    break;
                // Any enum value not matched above falls through to the SerialPort branch, as does
                // Unknown after the inference step.
                default:
                case ZWave.EInterfaceConnectionType.SerialPort:
                    actions.Add(new FeaturePageAction("set_html", "#serial-port-div-" + network.Id, BuildSerialPortSelect(network, selectedPort)));
                    actions.Add(new FeaturePageAction("init_select", "#serial-port-" + network.Id, null));
                    actions.Add(new FeaturePageAction("set_value", "#connection-type-" + network.Id, "serial"));
                    actions.Add(new FeaturePageAction("init_select", "#connection-type-" + network.Id, null));
                    actions.Add(new FeaturePageAction("set_value", "#network-url-" + network.Id, ""));
                    actions.Add(new FeaturePageAction("show", "#serial-port-div-" + network.Id, null));
                    actions.Add(new FeaturePageAction("hide", "#network-url-div-" + network.Id, null));
                    actions.Add(new FeaturePageAction("hide", "#znet-div-" + network.Id, null));
                    break;
            }

            return actions;
        }

        /// <summary>
        /// Builds the USB serial drop-down from the ports found at call time. The option values are
        /// the port names, so a port that has disappeared since it was saved shows up as no
        /// selection.
        /// </summary>
        private string BuildSerialPortSelect(NetworkController network, string selectedPort)
        {
            var htmlBuilder = new StringBuilder();
            List<string> ports = Utils.GetSerialPorts();
            htmlBuilder.AppendLine("<select class='mdb-select md-form' id='serial-port-" + network.Id + "'>");
            // The disabled placeholder is selected only when selectedPort is not among the found
            // ports. With ports COM3 and COM4, a stored COM4 selects that option; a null or
            // missing port selects the placeholder.
            htmlBuilder.AppendLine("<option value='' disabled " + (ports.Contains(selectedPort) ? "" : "selected") + "> Select the serial port </option>");
            foreach (string port in ports)
            {
                // Port names are HTML-encoded both as value and as text, and the match against
                // selectedPort is an exact, case-sensitive string comparison.
                htmlBuilder.AppendLine("<option value ='" + WebUtility.HtmlEncode(port) + "' " + ((selectedPort == port) ? "selected" : "") + "> " + WebUtility.HtmlEncode(port) + " </option>");
            }
            htmlBuilder.AppendLine("</select>");
            htmlBuilder.AppendLine("<label class='active'>Serial Port</label>");

            return htmlBuilder.ToString();
        }

        /// <summary>
        /// Builds a disabled select with a single pre-selected entry that depends on the host
        /// platform. The user cannot change it, and the value is fixed by the platform checks
        /// below.
        /// </summary>
        private string BuildSerialPortSelectForInternalInterface(NetworkController network)
        {
            var htmlBuilder = new StringBuilder();
            htmlBuilder.AppendLine("<select class='mdb-select md-form' id='serial-port-" + network.Id + "' disabled>");
            // The platform checks run in this order, and the first match decides. On Windows the
            // only option has an empty value and reports that no internal interface is available.
            if (Utils.IsRunningOnWindows())
            {
                htmlBuilder.AppendLine("<option value='' selected> No internal interface available </option>");
            }
            else if (Utils.IsRunningOnBananaPiBoard())
            {
                htmlBuilder.AppendLine("<option value='/dev/ttyS2' selected> /dev/ttyS2 </option>");
            }
            else
            {
                htmlBuilder.AppendLine("<option value='/dev/ttyAMA0' selected> /dev/ttyAMA0 </option>");
            }
            htmlBuilder.AppendLine("</select>");
            htmlBuilder.AppendLine("<label class='active'>Serial Port</label>");

            return htmlBuilder.ToString();
        }

        private string BuildZNetSelect(NetworkController network, string selectedPort)
        {
            var htmlBuilder = new StringBuilder();

            List<HsSystem> znetSystems = FindHsSystems.GetZNetSystems();
            // With no systems found, or a null list, only a plain message is written and no select
            // element exists, so no Z-NET can be picked.
            if (znetSystems == null || znetSystems.Count == 0)
            {
                htmlBuilder.AppendLine("No Z-NET found on your local network.");
            }
            else
            {
                // The placeholder stays selected unless selectedPort equals the URL built for one
                // of the found systems. Systems are matched by the same format string that builds
                // the option values.
                bool zNetFound = znetSystems.FirstOrDefault(m => string.Format("tcp://{0}:{1}", m.LocalIp, Controller.ZNetZWavePort) == selectedPort) != null;
                htmlBuilder.AppendLine("<select class='mdb-select md-form znet' id='znet-" + network.Id + "' data-network-id=\"" + network.Id + "\">");
                htmlBuilder.AppendLine("<option value='' disabled " + (zNetFound ? "" : "selected") + "> Select the Z-NET </option>");
                foreach (HsSystem znetSystem in znetSystems)
                {
                    string port = string.Format("tcp://{0}:{1}", znetSystem.LocalIp, Controller.ZNetZWavePort);
                    // The URL and the machine name are both encoded. Two systems with the same
                    // LocalIp produce identical option values.
                    htmlBuilder.AppendLine("<option value ='" + WebUtility.HtmlEncode(port) + "' " + ((selectedPort == port) ? "selected" : "") + "> " + WebUtility.HtmlEncode(znetSystem.Machine) + " </option>");
                }
                htmlBuilder.AppendLine("</select>");
                htmlBuilder.AppendLine("<label class='active'>Z-NET</label>");
            }

            return htmlBuilder.ToString();
        }

        /// <summary>
        /// Emits the static interface-settings skeleton: the connection type select, empty serial
        /// and Z-NET containers, a hidden URL field, six empty key inputs and a Save button.
        /// GetPageActionsForInterfaceSettingsUpdate later fills and shows the parts that match the
        /// connection type.
        /// </summary>
        private string BuildHtmlInterfaceSettings(NetworkController network)
        {
            var htmlBuilder = new StringBuilder();

            htmlBuilder.AppendLine("<div class=\"streakhs grey lighten-2\">Z-Wave Interface</div>");
            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("  <div class=\"col-md-6\">");
            htmlBuilder.AppendLine("    <select class=\"mdb-select md-form connection-type\" id=\"connection-type-" + network.Id + "\" data-network-id=\"" + network.Id + "\">");
            // These option values are the exact strings the connection-type switch writes with
            // set_value, so the two lists must stay in step.
            htmlBuilder.AppendLine("      <option value=\"serial\">USB</option>");
            htmlBuilder.AppendLine("      <option value=\"network\">Network (TCP)</option>");
            htmlBuilder.AppendLine("      <option value=\"znet\">Z-NET</option>");
            htmlBuilder.AppendLine("      <option value=\"internal\">Internal</option>");
            htmlBuilder.AppendLine("    </select>");
            htmlBuilder.AppendLine("    <label class=\"active\">Connection Type</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");
            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            // Both containers are empty here and are filled by BuildSerialPortSelect,
            // BuildSerialPortSelectForInternalInterface or BuildZNetSelect through set_html.
            htmlBuilder.AppendLine("  <div id=\"serial-port-div-" + network.Id + "\" class=\"col-md-6 md-form\"></div>");
            htmlBuilder.AppendLine("  <div id=\"znet-div-" + network.Id + "\" class=\"col-md-6 md-form\" style=\"display: none;\"></div>");
            htmlBuilder.AppendLine("</div>");
            // The URL row starts hidden and is shown only for the Network and Z-NET types.
            htmlBuilder.AppendLine("<div id=\"network-url-div-" + network.Id + "\" class=\"row mt-1 mb-1 no-gutters\" style=\"display: none;\">");
            htmlBuilder.AppendLine("  <div class=\"col-md-6 md-form\">");
            htmlBuilder.AppendLine("    <input type=\"text\" id=\"network-url-" + network.Id + "\" class=\"form-control\" name=\"network-url\" value=\"\">");
            htmlBuilder.AppendLine("    <label id=\"network-url-label-" + network.Id + "\" class=\"ml-3\" for=\"network-url-" + network.Id + "\">Network URL</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("  <div class=\"col-12\">");
            htmlBuilder.AppendLine("    Security Keys");
            // Every button carries data-network-id, so one page script can tell which network's
            // tab a click came from when several networks are shown.
            htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-default generate-random-keys-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Generate random security keys'>");
            htmlBuilder.AppendLine("      <span class=\"far fa-sync-alt\"></span>");
            htmlBuilder.AppendLine("    </button>");
            htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-default import-keys-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Import security keys from legacy Z-Wave plugin'>");
            htmlBuilder.AppendLine("      <span class=\"far fa-arrow-to-bottom \"></span>");
            htmlBuilder.AppendLine("    </button>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("  <div class=\"col-sm-6 col-12 md-form\">");
            // The key inputs start empty. Their values arrive only through the set_value actions,
            // and their ids end in the network id just like the selectors used there.
            htmlBuilder.AppendLine("    <input type=\"text\" id=\"sec-key-s2un-" + network.Id + "\" class=\"form-control\" name=\"sec-key-s2un\" value=\"\">");
            htmlBuilder.AppendLine("    <label id=\"sec-key-s2un-label-" + network.Id + "\" class=\"ml-3\" for=\"sec-key-s2un-" + network.Id + "\">S2 Unauthenticated</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("  <div class=\"col-sm-6 col-12 md-form\">");
            htmlBuilder.AppendLine("    <input type=\"text\" id=\"sec-key-s2au-" + network.Id + "\" class=\"form-control\" name=\"sec-key-s2au\" value=\"\">");
            htmlBuilder.AppendLine("    <label id=\"sec-key-s2au-label-" + network.Id + "\" class=\"ml-3\" for=\"sec-key-s2au-" + network.Id + "\">S2 Authenticated</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("  <div class=\"col-sm-6 col-12 md-form\">");
            htmlBuilder.AppendLine("    <input type=\"text\" id=\"sec-key-s2ac-" + network.Id + "\" class=\"form-control\" name=\"sec-key-s2ac\" value=\"\">");
            htmlBuilder.AppendLine("    <label id=\"sec-key-s2ac-label-" + network.Id + "\" class=\"ml-3\" for=\"sec-key-s2ac-" + network.Id + "\">S2 Access Control</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("  <div class=\"col-sm-6 col-12 md-form\">");
            htmlBuilder.AppendLine("    <input type=\"text\" id=\"sec-key-s0-" + network.Id + "\" class=\"form-control\" name=\"sec-key-s0\" value=\"\">");
            htmlBuilder.AppendLine("    <label id=\"sec-key-s0-label-" + network.Id + "\" class=\"ml-3\" for=\"sec-key-s0-" + network.Id + "\">S0 Legacy</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("  <div class=\"col-12\">");
            htmlBuilder.AppendLine("    Long Range Security Keys");
            htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-default generate-random-lr-keys-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Generate random long range security keys'>");
            htmlBuilder.AppendLine("      <span class=\"far fa-sync-alt\"></span>");
            htmlBuilder.AppendLine("    </button>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("  <div class=\"col-sm-6 col-12 md-form\">");
            htmlBuilder.AppendLine("    <input type=\"text\" id=\"sec-key-lr-s2au-" + network.Id + "\" class=\"form-control\" name=\"sec-key-lr-s2au\" value=\"\">");
            htmlBuilder.AppendLine("    <label id=\"sec-key-lr-s2au-label-" + network.Id + "\" class=\"ml-3\" for=\"sec-key-lr-s2au-" + network.Id + "\">S2 Authenticated</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("  <div class=\"col-sm-6 col-12 md-form\">");
            htmlBuilder.AppendLine("    <input type=\"text\" id=\"sec-key-lr-s2ac-" + network.Id + "\" class=\"form-control\" name=\"sec-key-lr-s2ac\" value=\"\">");
            htmlBuilder.AppendLine("    <label id=\"sec-key-lr-s2ac-label-" + network.Id + "\" class=\"ml-3\" for=\"sec-key-lr-s2ac-" + network.Id + "\">S2 Access Control</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("  <div class=\"col d-flex justify-content-start\">");
            // The button's tooltip promises a restart, but SaveInterfaceSettings skips the restart
            // for a disabled network.
            htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-default waves-effect waves-light save-settings-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Save Z-Wave Interface Settings and Restart Z-Wave JS'>");
            htmlBuilder.AppendLine("      Save");
            htmlBuilder.AppendLine("    </button>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            return htmlBuilder.ToString();
        }

        /// <summary>
        /// Builds the Z-WAVE JS network section: the External checkbox with its IP and port fields,
        /// the front-end checkbox, the friendly name, a Save button, an empty status area and the
        /// network control buttons. Its initial values are read from the controller when the HTML
        /// is built, so the HTML must be rebuilt to reflect later changes.
        /// </summary>
        private string BuildHtmlZWaveJSSettings(NetworkController network)
        {
            var htmlBuilder = new StringBuilder();

            htmlBuilder.AppendLine("<div class=\"streakhs grey lighten-2\">Z-Wave JS Network</div>");
            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("  <div class='form-check'>");
            // The External checkbox is pre-checked from ZWaveJsExternal. Its data-network-id
            // attribute value is written without quotes.
            htmlBuilder.AppendLine("   <input type='checkbox' class='form-check-input zwavejs-external' id='zwavejs-external-" + network.Id + "' data-network-id=" + network.Id + " " + (network.ZWaveJsExternal ? "checked" : "") + "/>");
            htmlBuilder.AppendLine("    <label class='form-check-label' for='zwavejs-external-" + network.Id + "'>External</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            // The external settings block is hidden by an inline style when the server is not
            // external, and visible otherwise.
            htmlBuilder.AppendLine("<div id=\"zwavejs-external-settings-div-" + network.Id + "\" " + (network.ZWaveJsExternal ? "" : "style=\"display: none\"") + ">");
            htmlBuilder.AppendLine("  <div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("    <div class=\"col-sm-6 col-12 md-form\">");
            // Free-text values are HTML-encoded, while the numeric ports are written as they are.
            htmlBuilder.AppendLine("      <input type=\"text\" id=\"zwavejs-ipaddress-" + network.Id + "\" class=\"form-control\" value=\"" + WebUtility.HtmlEncode(network.ZWaveJsIpAddress) + "\">");
            htmlBuilder.AppendLine("      <label id=\"zwavejs-ipaddress-label-" + network.Id + "\" class=\"active ml-3\" for=\"zwavejs-ipaddress-" + network.Id + "\">IP Address</label>");
            htmlBuilder.AppendLine("    </div>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("  <div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("    <div class=\"col-sm-6 col-12 md-form\">");
            htmlBuilder.AppendLine("      <input type=\"number\" id=\"zwavejs-wsport-" + network.Id + "\" class=\"form-control\" value=\"" + network.ZWaveJsWsPort + "\">");
            htmlBuilder.AppendLine("      <label id=\"zwavejs-wsport-label-" + network.Id + "\" class=\"active ml-3\" for=\"zwavejs-wsport-" + network.Id + "\">Websocket Port</label>");
            htmlBuilder.AppendLine("    </div>");
            htmlBuilder.AppendLine("    <div class=\"col-sm-6 col-12 md-form\">");
            htmlBuilder.AppendLine("      <input type=\"number\" id=\"zwavejs-uiport-" + network.Id + "\" class=\"form-control\" value=\"" + network.ZWaveJsUiPort + "\">");
            htmlBuilder.AppendLine("      <label id=\"zwavejs-uiport-label-" + network.Id + "\" class=\"active ml-3\" for=\"zwavejs-uiport-" + network.Id + "\">Front-End Port</label>");
            htmlBuilder.AppendLine("    </div>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("  <div class='form-check'>");
            // The front-end checkbox reflects ShowZWaveJsFrontEnd. Changing it on save can lead to
            // a full page reload.
            htmlBuilder.AppendLine("   <input type='checkbox' class='form-check-input' id='zwavejs-show-front-end-" + network.Id + "' " + (network.ShowZWaveJsFrontEnd ? "checked" : "") + "/>");
            htmlBuilder.AppendLine("    <label class='form-check-label-" + network.Id + "' for='zwavejs-show-front-end-" + network.Id + "'>Show ZWave JS Front-End</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("  <div class=\"col-sm-6 col-12 md-form\">");
            // The friendly name entered here is also the tab header text, which
            // SaveZWaveJsSettings updates on its own when the name changes.
            htmlBuilder.AppendLine("    <input type=\"text\" id=\"zwavejs-friendly-name-" + network.Id + "\" class=\"form-control\" value=\"" + WebUtility.HtmlEncode(network.FriendlyName) + "\">");
            htmlBuilder.AppendLine("    <label id=\"zwavejs-friendly-name-label-" + network.Id + "\" class=\"active ml-3\" for=\"zwavejs-friendly-name-" + network.Id + "\">Friendly Name</label>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("  <div class=\"col d-flex justify-content-start\">");
            htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-default waves-effect waves-light save-zwavejs-settings-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Save Z-Wave JS Settings and Restart it if necessary.'>");
            htmlBuilder.AppendLine("      Save");
            htmlBuilder.AppendLine("    </button>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            htmlBuilder.AppendLine("<div class=\"streakhs grey lighten-2\">Status</div>");
            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            // GetPageActionsForStatusUpdate fills this empty div.
            htmlBuilder.AppendLine("  <div id=\"status-div-" + network.Id + "\" class=\"col\">");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            htmlBuilder.AppendLine("<div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("  <div class=\"col d-flex justify-content-start\">");
            // A disabled network gets only an Enable button. An enabled one gets Disable and
            // Restart. The set of buttons changes only when this HTML is rebuilt, which is why
            // Enable and Disable refresh the whole tab.
            if (network.Disabled)
            {
                htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-default waves-effect waves-light enable-network-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Enable this Z-Wave JS Network'>");
                htmlBuilder.AppendLine("      Enable Network");
                htmlBuilder.AppendLine("    </button>");
            }
            else
            {
                htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-default waves-effect waves-light disable-network-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Disable this Z-Wave JS Network'>");
                htmlBuilder.AppendLine("      Disable Network");
                htmlBuilder.AppendLine("    </button>");
                htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-default waves-effect waves-light restart-network-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Restart this Z-Wave JS Network'>");
                htmlBuilder.AppendLine("      Restart Network");
                htmlBuilder.AppendLine("    </button>");
            }
            // Delete and Add New Network appear in every state.
            htmlBuilder.AppendLine("    <button type=\"button\" class=\"btn btn-danger waves-effect waves-light delete-network-btn\" data-network-id='" + network.Id + "' data-tooltip='tooltip' data-placement='top' title='Delete this Z-Wave JS Network'>");
            htmlBuilder.AppendLine("      Delete Network");
            htmlBuilder.AppendLine("    </button>");
            htmlBuilder.AppendLine("      <a href=\"/ZWavePlus/add-network.html\" class=\"btn btn-primary\"  data-tooltip='tooltip' data-placement='top' title='Add a new Z-Wave JS Network'>Add New Network</a>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            return htmlBuilder.ToString();
        }

        /// <summary>
        /// Chooses what a network's tab shows. An external server gets only the network section and
        /// status. A local server that is installing or starting gets a waiting message. Otherwise
        /// the tab gets the interface section, the network section, the status and the interface
        /// values.
        /// </summary>
        private List<FeaturePageAction> GetPageActionsForZWaveJsTabUpdate(NetworkController network)
        {
            var actions = new List<FeaturePageAction>();
            // The external case skips the interface section and its value actions, because no
            // interface fields exist in that HTML for them to target.
            if (network.ZWaveJsExternal)
            {
                var htmlBuilder = new StringBuilder();
                htmlBuilder.AppendLine(BuildHtmlZWaveJSSettings(network));
                // The set_html comes first in the list because the status actions that follow
                // address elements that exist only in this new HTML.
                actions.Add(new FeaturePageAction("set_html", "#network-tab-html-" + network.Id, htmlBuilder.ToString()));
                actions.AddRange(GetPageActionsForStatusUpdate(network));
            }
            else if (network.ZWaveJsUi.IsInstalling)
            {
                // While the local server is installing or starting, the tab holds only a message.
                // The status and interface actions are left out because their elements are not
                // present.
                string html = "<div>Z-Wave JS is being installed, this can take a while, please wait and refresh the page in a few minutes.</div>";
                actions.Add(new FeaturePageAction("set_html", "#network-tab-html-" + network.Id, html));
            }
            else if (network.ZWaveJsUi.IsStarting)
            {
                string html = "<div>Z-Wave JS is starting, please refresh the page in a few seconds.</div>";
                actions.Add(new FeaturePageAction("set_html", "#network-tab-html-" + network.Id, html));
            }
            else
            {
                // The interface section is placed above the network section. Both strings are
                // built before the single set_html that replaces the tab content.
                var htmlBuilder = new StringBuilder();
                htmlBuilder.AppendLine(BuildHtmlInterfaceSettings(network));
                htmlBuilder.AppendLine(BuildHtmlZWaveJSSettings(network));
                actions.Add(new FeaturePageAction("set_html", "#network-tab-html-" + network.Id, htmlBuilder.ToString()));
                actions.AddRange(GetPageActionsForStatusUpdate(network));
                // The interface values come from the stored settings, so the form always shows
                // what is saved and not what the user last chose without saving.
                actions.AddRange(GetPageActionsForInterfaceSettingsUpdate(network, network.ZWaveJsUi.InterfaceConnectionType, network.ZWaveJsUi.GetSerialPort()));
            }
            return actions;
        }

        /// <summary>
        /// Builds a select with one option per ELogType name. The option whose name equals
        /// selectedLogLevel.ToString() is marked selected.
        /// </summary>
        private string BuildLogLevelSelect(string id, string label, HomeSeer.PluginSdk.Logging.ELogType selectedLogLevel)
        {
            var htmlBuilder = new StringBuilder();
            htmlBuilder.AppendLine("<select class='mdb-select md-form' id='" + id + "'>");
            // The enum names serve as both value and text, so the page sends back a name that can
            // be parsed into the enum again.
            foreach (string logLevel in System.Enum.GetNames(typeof(HomeSeer.PluginSdk.Logging.ELogType)))
            {
                htmlBuilder.AppendLine("<option value ='" + logLevel + "' " + ((selectedLogLevel.ToString() == logLevel) ? "selected" : "") + "> " + logLevel + " </option>");
            }
            htmlBuilder.AppendLine("</select>");
            htmlBuilder.AppendLine("<label class='mdb-main-label'>" + label + "</label>");
            return htmlBuilder.ToString();
        }

        /// <summary>
        /// Rebuilds both log level selects and writes the current Logger values into the other
        /// logging controls. Because everything is read from Logger at call time, it also serves as
        /// the refresh after a save.
        /// </summary>
        private List<FeaturePageAction> GetPageActionsForLoggingTabUpdate()
        {
            return new List<FeaturePageAction>()
            {
                new FeaturePageAction("set_html", "#settings-logging-loglevel-div", BuildLogLevelSelect("settings-logging-loglevel", "Log Level", Logger.LogLevel)),
                new FeaturePageAction("init_select", "#settings-logging-loglevel", null),
                new FeaturePageAction("set_html", "#settings-logging-fileloglevel-div", BuildLogLevelSelect("settings-logging-fileloglevel", "File Log Level", Logger.FileLogLevel)),
                new FeaturePageAction("init_select", "#settings-logging-fileloglevel", null),
                new FeaturePageAction(Logger.LogToFileEnabled ? "add_prop" : "remove_prop", "#settings-logging-logtofileenabled", "checked"),
                new FeaturePageAction(Logger.LogToFileEnabled ? "show" : "hide", "#settings-logging-filelog-div", null),
                new FeaturePageAction("set_value", "#settings-logging-maxfilesize", Logger.MaxFileSizeInMB.ToString()),
                new FeaturePageAction("add_class", "#settings-logging-maxfilesize-label", "active"),
                new FeaturePageAction("set_value", "#settings-logging-maxarchivefiles", Logger.MaxArchiveFiles.ToString()),
                new FeaturePageAction("add_class", "#settings-logging-maxarchivefiles-label", "active")
            };
        }

        /// <summary>
        /// Order matters: the page body goes first because it creates the tab containers that every
        /// later action targets. Then each network's tab follows, and the Logging tab comes last.
        /// </summary>
        private List<FeaturePageAction> GetPageActionsForAllTabsUpdate(string activeNetworkId)
        {
            var actions = new List<FeaturePageAction>();

            actions.Add(new FeaturePageAction("set_html", "#page-body", BuildHtmlPageBody(activeNetworkId)));

            // Each network's actions are independent, and all of them target ids ending in that
            // network's Id.
            foreach (NetworkController network in _controller.AllNetworkControllers)
            {
                actions.AddRange(GetPageActionsForZWaveJsTabUpdate(network));
            }

            actions.AddRange(GetPageActionsForLoggingTabUpdate());
            return actions;
        }
        #endregion
        #region Callbacks

        /// <summary>
        /// The handler for the page's initial request. It renders every tab with the first network
        /// selected.
        /// </summary>
        private JsonResponse LoadPage(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                // With no networks, the null-conditional yields null and BuildHtmlPageBody makes
                // the Logging tab the active one instead.
                actions.AddRange(GetPageActionsForAllTabsUpdate(_controller.FirstNetworkController?.Id));
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Writes the tab headers and the empty tab panes. Exactly one tab is marked active: the
        /// network whose Id equals activeNetworkId, or the Logging tab when activeNetworkId is null
        /// or empty.
        /// </summary>
        private string BuildHtmlPageBody(string activeNetworkId)
        {
            var htmlBuilder = new StringBuilder();
            // For example, with networks A and B and activeNetworkId equal to A's Id, A's header
            // and pane are active and Logging is not. An id that matches no network leaves no tab
            // active.
            bool active = string.IsNullOrEmpty(activeNetworkId);

            // Tab headers
            htmlBuilder.AppendLine("<ul class=\"nav nav-tabs hs-tabs\" role=\"tablist\">");
            foreach (NetworkController network in _controller.AllNetworkControllers)
            {
                // Headers and panes are built in two separate passes over the same collection, so
                // their order matches only if AllNetworkControllers lists the networks in the same
                // order both times.
                htmlBuilder.AppendLine(BuildHtmlNetworkTabHeader(network, activeNetworkId == network.Id));
            }

            htmlBuilder.AppendLine("<li class=\"nav-item\">");
            // The Logging anchor's aria-selected is written as "false" even when the tab is
            // active.
            htmlBuilder.AppendLine("  <a class=\"nav-link " + (active ? "active" : "") + "\" id=\"logging-tab\" data-toggle=\"tab\" href=\"#logging-tab-md\" role=\"tab\" aria-controls=\"logging-tab-md\" aria-selected=\"false\">Logging</a>");
            htmlBuilder.AppendLine("</li>");
            htmlBuilder.AppendLine("</ul>");

            // Tab contents
            htmlBuilder.AppendLine("<div class=\"tab-content card pt-2\">");

            foreach (NetworkController network in _controller.AllNetworkControllers)
            {
                htmlBuilder.AppendLine(BuildHtmlNetworkTabContent(network, activeNetworkId == network.Id));
            }

            htmlBuilder.AppendLine(BuildHtmlLoggingTabContent(active));

            htmlBuilder.AppendLine("</div>");

            return htmlBuilder.ToString();
        }

        /// <summary>
        /// Builds one tab header whose href links to the pane id from BuildHtmlNetworkTabContent.
        /// The anchor's id is the target SaveZWaveJsSettings uses to rename the tab.
        /// </summary>
        private string BuildHtmlNetworkTabHeader(NetworkController network, bool active)
        {
            var htmlBuilder = new StringBuilder();

            htmlBuilder.AppendLine("<li class=\"nav-item\">");
            htmlBuilder.AppendLine("  <a class=\"nav-link " + (active ? "active" : "") + "\" id=\"network-tab-" + network.Id + "\" data-toggle=\"tab\" href=\"#network-tab-md-" + network.Id + "\" role=\"tab\" aria-controls=\"network-tab-md-" + network.Id + "\" aria-selected=\"" + (active ? "true" : "false") + "\">" + WebUtility.HtmlEncode(network.FriendlyName) + "</a>");
            htmlBuilder.AppendLine("</li>");
            return htmlBuilder.ToString();
        }

        /// <summary>
        /// The pane holds only an empty inner div, network-tab-html plus the Id, which
        /// GetPageActionsForZWaveJsTabUpdate later fills.
        /// </summary>
        private string BuildHtmlNetworkTabContent(NetworkController network, bool active)
        {
            var htmlBuilder = new StringBuilder();

            htmlBuilder.AppendLine("<div class=\"tab-pane fade " + (active ? "show active" : "") + "\" id=\"network-tab-md-" + network.Id + "\" role=\"tabpanel\">");
            htmlBuilder.AppendLine("  <div id=\"network-tab-html-" + network.Id + "\">");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            return htmlBuilder.ToString();
        }

        /// <summary>
        /// The Logging pane is static HTML with empty select containers and unset inputs. All of
        /// its values come from GetPageActionsForLoggingTabUpdate.
        /// </summary>
        private string BuildHtmlLoggingTabContent(bool active)
        {
            var htmlBuilder = new StringBuilder();

            htmlBuilder.AppendLine("<div class=\"tab-pane fade " + (active ? "show active" : "") + "\" id=\"logging-tab-md\" role=\"tabpanel\">");
            htmlBuilder.AppendLine("  <div id=\"logging-tab-html\">");
            htmlBuilder.AppendLine("    <div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("      <div id=\"settings-logging-loglevel-div\" class=\"col-sm-6\">");
            htmlBuilder.AppendLine("      </div>");
            htmlBuilder.AppendLine("    </div>");

            htmlBuilder.AppendLine("    <div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("      <div class=\"col-sm-6 col-12 form-check\">");
            htmlBuilder.AppendLine("        <input type=\"checkbox\" class=\"form-check-input\" id=\"settings-logging-logtofileenabled\">");
            htmlBuilder.AppendLine("        <label class=\"form-check-label\" for=\"settings-logging-logtofileenabled\">Log To File</label>");
            htmlBuilder.AppendLine("      </div>");
            htmlBuilder.AppendLine("    </div>");

            // The file log block is shown or hidden by the logging update to match
            // LogToFileEnabled.
            htmlBuilder.AppendLine("    <div id=\"settings-logging-filelog-div\">");
            htmlBuilder.AppendLine("      <div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("        <div id=\"settings-logging-fileloglevel-div\" class=\"col-sm-6\">");
            htmlBuilder.AppendLine("        </div>");
            htmlBuilder.AppendLine("      </div>");

            htmlBuilder.AppendLine("      <div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("        <div class=\"col-sm-6 col-12 md-form md-outline\">");
            // The ranges in the labels are shown as text only; nothing in this class checks them.
            htmlBuilder.AppendLine("          <input type=\"number\" step=\"1\" pattern=\"[0-9]*\" id=\"settings-logging-maxfilesize\" class=\"form-control\">");
            htmlBuilder.AppendLine("          <label id=\"settings-logging-maxfilesize-label\" for=\"settings-logging-maxfilesize\">Max File Size  (1MB to 100MB)</label>");
            htmlBuilder.AppendLine("        </div>");
            htmlBuilder.AppendLine("        <div class=\"col-sm-6 col-12 md-form md-outline\">");
            htmlBuilder.AppendLine("          <input type=\"number\" step=\"1\" pattern=\"[0-9]*\" id=\"settings-logging-maxarchivefiles\" class=\"form-control\">");
            htmlBuilder.AppendLine("          <label id=\"settings-logging-maxarchivefiles-label\" for=\"settings-logging-maxarchivefiles\">Max Number of Archive Files  (1 to 10)</label>");
            htmlBuilder.AppendLine("        </div>");
            htmlBuilder.AppendLine("      </div>");
            htmlBuilder.AppendLine("    </div>");

            htmlBuilder.AppendLine("    <div class=\"row mt-1 mb-1 no-gutters\">");
            htmlBuilder.AppendLine("      <div class=\"col d-flex justify-content-start\">");
            htmlBuilder.AppendLine("        <button type=\"button\" id=\"save-logging-settings-btn\" class=\"btn btn-default waves-effect waves-light\" data-tooltip='tooltip' data-placement='top' title='Save Logging Settings'>Save</button>");
            htmlBuilder.AppendLine("      </div>");
            htmlBuilder.AppendLine("    </div>");
            htmlBuilder.AppendLine("  </div>");
            htmlBuilder.AppendLine("</div>");

            return htmlBuilder.ToString();
        }

        /// <summary>
        /// Enables a disabled network and starts it, with the boolean result of Start choosing a
        /// success or warning popup. In every case without an exception, the tab is rebuilt so the
        /// buttons match the new state.
        /// </summary>
        private JsonResponse EnableZWaveJS(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveZWaveJsSettingsJsonRequest(request);
                string networkId = saveSettingsRequest.NetworkId;
                NetworkController networkController = _controller.GetNetworkControllerByNetworkId(networkId);
                // An already enabled network gets only a warning and is not restarted.
                if (!networkController.Disabled)
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", networkController.FriendlyName + " is already enabled."));
                }
                else
                {
                    // Disabled is cleared before Start, so the network stays enabled even when the
                    // start fails, as the warning text says.
                    networkController.Disabled = false;
                    if (networkController.Start(waitForClientInit: true, restart: true))
                    {
                        actions.Add(new FeaturePageAction("popsuccessmessage", "", networkController.FriendlyName + " has been enabled and started successfully."));
                    }
                    else
                    {
                        actions.Add(new FeaturePageAction("popwarningmessage", "", networkController.FriendlyName + " has been enabled but failed to start. Check the logs for more information."));
                    }
                }

                actions.AddRange(GetPageActionsForZWaveJsTabUpdate(networkController));
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Marks the network disabled and stops it, then rebuilds the tab so it shows the Enable
        /// button.
        /// </summary>
        private JsonResponse DisableZWaveJS(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveZWaveJsSettingsJsonRequest(request);
                string networkId = saveSettingsRequest.NetworkId;
                NetworkController networkController = _controller.GetNetworkControllerByNetworkId(networkId);

                if (networkController.Disabled)
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", networkController.FriendlyName + " is already disabled."));
                }
                else
                {
                    // Disabled is set before Stop.
                    networkController.Disabled = true;
                    networkController.Stop();
                    actions.Add(new FeaturePageAction("popsuccessmessage", "", networkController.FriendlyName + " has been stopped and disabled successfully."));
                }

                actions.AddRange(GetPageActionsForZWaveJsTabUpdate(networkController));
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Restarts without changing any setting. Only the status text is refreshed, because the
        /// buttons do not depend on whether the restart succeeded.
        /// </summary>
        private JsonResponse RestartZWaveJS(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveZWaveJsSettingsJsonRequest(request);
                string networkId = saveSettingsRequest.NetworkId;
                NetworkController networkController = _controller.GetNetworkControllerByNetworkId(networkId);

                if (networkController.Start(waitForClientInit: true, restart: true))
                {
                    actions.Add(new FeaturePageAction("popsuccessmessage", "", networkController.FriendlyName + " restarted successfully."));
                }
                else
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", "Failed to restart " + networkController.FriendlyName + ". Check the logs for more information."));
                }

                actions.AddRange(GetPageActionsForStatusUpdate(networkController));
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Removes a network and rebuilds the whole page, because the set of tabs changes.
        /// </summary>
        private JsonResponse DeleteZWaveJS(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveZWaveJsSettingsJsonRequest(request);
                string networkId = saveSettingsRequest.NetworkId;
                // The controller is fetched before deletion so its friendly name is still
                // available for both messages.
                NetworkController networkController = _controller.GetNetworkControllerByNetworkId(networkId);

                if (_controller.DeleteNetworkController(networkId))
                {
                    actions.Add(new FeaturePageAction("popsuccessmessage", "", networkController.FriendlyName + " deleted successfully."));
                }
                else
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", "Failed to delete " + networkController.FriendlyName + ". Check the logs for more information."));
                }

                // After deletion, the first remaining network becomes the active tab. With none
                // left, the Logging tab is active.
                actions.AddRange(GetPageActionsForAllTabsUpdate(_controller.FirstNetworkController?.Id));
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Previews a new connection type without storing it. The interface controls are
        /// re-rendered from the request's type and port, while the key fields are read again from
        /// the stored keys.
        /// </summary>
        private JsonResponse ChangeInterfaceConnectionType(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveInterfaceSettingsJsonRequest(request);
                string networkId = saveSettingsRequest.NetworkId;
                NetworkController networkController = _controller.GetNetworkControllerByNetworkId(networkId);

                // Passing the request's values lets GetPageActionsForInterfaceSettingsUpdate infer
                // the type from the port when the request gives Unknown.
                actions.AddRange(GetPageActionsForInterfaceSettingsUpdate(networkController, saveSettingsRequest.GetInterfaceConnectionType(), saveSettingsRequest.SerialPort));
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Stores the interface type, port and keys on the network's Z-Wave JS settings object,
        /// restarts the network when it is enabled, then refreshes the status and the interface
        /// form from what is now stored.
        /// </summary>
        private JsonResponse SaveInterfaceSettings(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveInterfaceSettingsJsonRequest(request);
                string networkId = saveSettingsRequest.NetworkId;
                NetworkController networkController = _controller.GetNetworkControllerByNetworkId(networkId);

                // The type is stored before the port and keys, and all three are stored before any
                // restart.
                networkController.ZWaveJsUi.InterfaceConnectionType = saveSettingsRequest.GetInterfaceConnectionType();
                networkController.ZWaveJsUi.SetSerialPort(saveSettingsRequest.SerialPort);
                networkController.ZWaveJsUi.SetSecurityKeys(saveSettingsRequest.SecKeyS2Unauthenticated,
                                                           saveSettingsRequest.SecKeyS2Authenticated,
                                                           saveSettingsRequest.SecKeyS2AccessControl,
                                                           saveSettingsRequest.SecKeyS0,
                                                           saveSettingsRequest.SecKeyLRS2Authenticated,
                                                           saveSettingsRequest.SecKeyLRS2AccessControl);

                // A disabled network only saves, and its status keeps reporting it as disabled.
                if (networkController.Disabled)
                {
                    actions.Add(new FeaturePageAction("popsuccessmessage", "", "Interface settings have been saved."));
                }
                else
                {
                    if (networkController.Start(waitForClientInit: true, restart: true))
                    {
                        actions.Add(new FeaturePageAction("popsuccessmessage", "", "Interface settings have been saved, and ZWave JS has been restarted successfully."));
                    }
                    else
                    {
                        actions.Add(new FeaturePageAction("popwarningmessage", "", "Interface settings have been saved, but the restart of Z-Wave JS has failed. Check the logs for more information."));
                    }
                }

                actions.AddRange(GetPageActionsForStatusUpdate(networkController));
                // The form is refreshed from the stored values, not from the request, so it shows
                // what was actually kept.
                actions.AddRange(GetPageActionsForInterfaceSettingsUpdate(networkController, networkController.ZWaveJsUi.InterfaceConnectionType, networkController.ZWaveJsUi.GetSerialPort()));
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Reads keys from the legacy plugin into the form fields of one network. Nothing here
        /// stores them; only actions that set field values are returned.
        /// </summary>
        private JsonResponse ImportSecurityKeys(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveZWaveJsSettingsJsonRequest(request);
                string networkId = saveSettingsRequest.NetworkId;
                NetworkController networkController = _controller.GetNetworkControllerByNetworkId(networkId);

                // The out parameters come in a different order than in GetSecurityKeys: s0 is
                // first here. The two long-range keys are not imported.
                LegacyPlugin.GetLegacySecurityKeys(out string s0, out string s2un, out string s2au, out string s2ac);

                // A warning is shown only when all four keys are null or empty.
                if (string.IsNullOrEmpty(s0) &&
                    string.IsNullOrEmpty(s2un) &&
                    string.IsNullOrEmpty(s2au) &&
                    string.IsNullOrEmpty(s2ac))
                {
                    actions.Add(new FeaturePageAction("popwarningmessage", "", "Could not find any security keys to import from the legacy Z-Wave plugin"));
                }
                else
                {
                    // Each non-empty key overwrites its field and activates its label. Empty keys
                    // leave their fields as they are, so a partial import keeps any values already
                    // typed in.
                    if (!string.IsNullOrEmpty(s2un))
                    {
                        actions.Add(new FeaturePageAction("set_value", "#sec-key-s2un-" + networkController.Id, s2un));
                        actions.Add(new FeaturePageAction("add_class", "#sec-key-s2un-label-" + networkController.Id, "active"));
                    }

                    if (!string.IsNullOrEmpty(s2au))
                    {
                        actions.Add(new FeaturePageAction("set_value", "#sec-key-s2au-" + networkController.Id, s2au));
                        actions.Add(new FeaturePageAction("add_class", "#sec-key-s2au-label-" + networkController.Id, "active"));
                    }

                    if (!string.IsNullOrEmpty(s2ac))
                    {
                        actions.Add(new FeaturePageAction("set_value", "#sec-key-s2ac-" + networkController.Id, s2ac));
                        actions.Add(new FeaturePageAction("add_class", "#sec-key-s2ac-label-" + networkController.Id, "active"));
                    }

                    if (!string.IsNullOrEmpty(s0))
                    {
                        actions.Add(new FeaturePageAction("set_value", "#sec-key-s0-" + networkController.Id, s0));
                        actions.Add(new FeaturePageAction("add_class", "#sec-key-s0-label-" + networkController.Id, "active"));
                    }
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// JsonRequest function called when Save button is clicked
        /// </summary>
        private JsonResponse SaveZWaveJsSettings(JsonRequest request)
        {
            // The restart, updateTabInside and reloadPage flags are decided first, the new values
            // are stored next, and the flags are acted on at the end in a fixed order: Shut and
            // Init, then Start, then a reload or a tab refresh.
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                var saveSettingsRequest = new SaveZWaveJsSettingsJsonRequest(request);
                bool restart = false;
                bool updateTabInside = false;
                bool reloadPage = false;

                string networkId = saveSettingsRequest.NetworkId;
                NetworkController networkController = _controller.GetNetworkControllerByNetworkId(networkId);

                // Switching between external and local changes which sections the tab shows, so
                // the controller is reinitialised below.
                if (saveSettingsRequest.IsExternal() != networkController.ZWaveJsExternal)
                {
                    updateTabInside = true;
                }

                // Only the external flag, the IP address and the websocket port lead to a restart.
                // Changing just the front-end port, the name or the front-end checkbox does not.
                if (saveSettingsRequest.IsExternal() != networkController.ZWaveJsExternal ||
                    saveSettingsRequest.IpAddress != networkController.ZWaveJsIpAddress ||
                    saveSettingsRequest.GetWsPort() != networkController.ZWaveJsWsPort)
                {
                    // need to restart ZWave JS
                    if (!networkController.Disabled)
                    {
                        restart = true;
                    }
                }

                // All values are stored before Shut, Init and Start are called below.
                networkController.ZWaveJsExternal = saveSettingsRequest.IsExternal();
                networkController.ZWaveJsIpAddress = networkController.ZWaveJsExternal ? saveSettingsRequest.IpAddress : "127.0.0.1";
                networkController.ZWaveJsWsPort = saveSettingsRequest.GetWsPort();
                networkController.ZWaveJsUiPort = saveSettingsRequest.GetUiPort();

                if (saveSettingsRequest.FriendlyName != networkController.FriendlyName)
                {
                    networkController.FriendlyName = saveSettingsRequest.FriendlyName;
                    actions.Add(new FeaturePageAction("set_html", "#network-tab-" + networkController.Id, WebUtility.HtmlEncode(networkController.FriendlyName)));
                }

                // The front-end flag is stored first. The page is marked for reload only when
                // RegisterUnregisterFrontEndPage returns true.
                if (saveSettingsRequest.ShowFrontEnd() != networkController.ShowZWaveJsFrontEnd)
                {
                    networkController.ShowZWaveJsFrontEnd = saveSettingsRequest.ShowFrontEnd();
                    if (_controller.RegisterUnregisterFrontEndPage())
                    {
                        reloadPage = true;
                    }
                }

                // Shut followed by Init runs only when the external flag changed, and it runs
                // before the restart below.
                if (updateTabInside)
                {
                    networkController.Shut();
                    networkController.Init();
                }

                // A disabled network never reaches this restart, because restart stays false for
                // it.
                if (restart)
                {
                    if (networkController.Start(waitForClientInit: true, restart: true))
                    {
                        actions.Add(new FeaturePageAction("popsuccessmessage", "", "Settings have been saved, and ZWave JS has been restarted successfully."));
                    }
                    else
                    {
                        actions.Add(new FeaturePageAction("popwarningmessage", "", "Settings have been saved, but the restart of Z-Wave JS has failed. Check the logs for more information."));
                    }
                }
                else
                {
                    actions.Add(new FeaturePageAction("popsuccessmessage", "", "ZWave JS Settings saved successfully."));
                }

                // A reload replaces the tab refresh. Otherwise the tab is rebuilt so sections and
                // buttons match the stored settings.
                if (reloadPage)
                {
                    actions.Add(new FeaturePageAction("reload_page", "", null));
                }
                else
                {
                    actions.AddRange(GetPageActionsForZWaveJsTabUpdate(networkController));
                }
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }

        /// <summary>
        /// Stores the logging settings on the static Logger and then re-renders the Logging tab
        /// from Logger, so the form shows the values Logger actually holds.
        /// </summary>
        private JsonResponse SaveLoggingSettings(JsonRequest request)
        {
            var response = new PageActionResponse(request);
            var actions = new List<FeaturePageAction>();

            try
            {
                // The getters on the request convert the posted strings. If one of them throws,
                // the catch reports it, and any assignments made before it remain in effect.
                var saveSettingsRequest = new SaveLoggingSettingsJsonRequest(request);
                // Logging
                Logger.LogLevel = saveSettingsRequest.GetLogLevel();
                Logger.FileLogLevel = saveSettingsRequest.GetFileLogLevel();
                Logger.LogToFileEnabled = saveSettingsRequest.LogToFileEnabled();
                Logger.MaxArchiveFiles = saveSettingsRequest.GetMaxArchiveFiles();
                Logger.MaxFileSizeInMB = saveSettingsRequest.GetMaxFileSize();

                // The success popup is added before the refresh actions.
                actions.Add(new FeaturePageAction("popsuccessmessage", "", "Logging Settings saved successfully."));
                actions.AddRange(GetPageActionsForLoggingTabUpdate());
            }
            catch (System.Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
                actions.Add(new FeaturePageAction("popwarningmessage", "", ex.Message));
            }

            response.PageActions = actions;
            return response;
        }
        #endregion
        /// <summary>
        /// The static singleton is fetched once, when the type is initialised, and is shared by
        /// every instance. All network lookups, deletions and front-end registration go through it.
        /// </summary>
        private static readonly Controller _controller = Controller.GetInstance();
    }
}
