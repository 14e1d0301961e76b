using System;
using System.Collections.Generic;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HSPI_ZigbeePlus.Util;

namespace HSPI_ZigbeePlus
{
    /// <summary>
    /// The plugin's settings pages, built from the controller's current values; a saved page hands
    /// each changed view to the matching controller setter, which writes the INI file.
    /// </summary>
    internal class JuiSettingsPages
    {
        private const string GeneralPageId = "zigbee-general";
        private const string MqttPageId = "zigbee-mqtt";
        private const string Z2MPageId = "zigbee-z2m";

        private const string PollIntervalId = "poll-interval";
        private const string DoNotDeleteHsDevicesId = "do-not-delete-hs-devices";
        private const string SetBrightnessFromRgbColorId = "set-brightness-from-rgb-color";
        private const string ColorTemperatureUnitId = "color-temperature-unit";
        private const string MqttBrokerExternalId = "mqtt-broker-external";
        private const string MqttBrokerIpAddressId = "mqtt-broker-ip-address";
        private const string MqttBrokerPortId = "mqtt-broker-port";
        private const string MqttBrokerUsernameId = "mqtt-broker-username";
        private const string MqttBrokerPasswordId = "mqtt-broker-password";
        private const string MqttBrokerLogEnabledId = "mqtt-broker-log-enabled";
        private const string Z2MExternalId = "z2m-external";
        private const string Z2MIpAddressId = "z2m-ip-address";
        private const string Z2MBaseTopicId = "z2m-base-topic";
        private const string Z2MAuthTokenId = "z2m-auth-token";

        private Controller _controller = Controller.GetInstance();

        public SettingsCollection GetPages()
        {
            var pages = new SettingsCollection();

            var general = PageFactory.CreateSettingsPage(GeneralPageId, "General").Page;
            general.AddView(new InputView(PollIntervalId, "Poll interval (minutes, 0 = off)", _controller.PollInterval.ToString(), EInputType.Number));
            general.AddView(new ToggleView(DoNotDeleteHsDevicesId, "Keep devices removed from the Zigbee network", _controller.DoNotDeleteHsDevices));
            general.AddView(new ToggleView(SetBrightnessFromRgbColorId, "Set brightness from RGB color", _controller.SetBrightnessFromRgbColor));
            var units = new List<string>(Enum.GetNames(typeof(EColorTemperatureUnit)));
            general.AddView(new SelectListView(ColorTemperatureUnitId, "Color temperature unit", units, units, ESelectListType.DropDown, (int)_controller.ColorTemperatureUnit));
            pages.Add(general);

            var mqtt = PageFactory.CreateSettingsPage(MqttPageId, "MQTT Broker").Page;
            mqtt.AddView(new ToggleView(MqttBrokerExternalId, "Use an external MQTT broker", _controller.MqttBrokerExternal));
            mqtt.AddView(new InputView(MqttBrokerIpAddressId, "Broker IP address", _controller.MqttBrokerIpAddress, EInputType.Text));
            mqtt.AddView(new InputView(MqttBrokerPortId, "Broker port", _controller.MqttBrokerPort.ToString(), EInputType.Number));
            mqtt.AddView(new InputView(MqttBrokerUsernameId, "User name", _controller.MqttBrokerUsername, EInputType.Text));
            mqtt.AddView(new InputView(MqttBrokerPasswordId, "Password", _controller.MqttBrokerPassword, EInputType.Password));
            mqtt.AddView(new ToggleView(MqttBrokerLogEnabledId, "Log the built-in broker", _controller.MqttBrokerLogEnabled));
            pages.Add(mqtt);

            var z2m = PageFactory.CreateSettingsPage(Z2MPageId, "Zigbee2MQTT").Page;
            z2m.AddView(new ToggleView(Z2MExternalId, "Use an external Zigbee2MQTT", _controller.Zigbee2MqttExternal));
            z2m.AddView(new InputView(Z2MIpAddressId, "Zigbee2MQTT IP address", _controller.Zigbee2MqttIpAddress, EInputType.Text));
            z2m.AddView(new InputView(Z2MBaseTopicId, "Base topic", _controller.Zigbee2MqttBaseTopic, EInputType.Text));
            z2m.AddView(new InputView(Z2MAuthTokenId, "Front-end auth token", _controller.Zigbee2MqttAuthToken, EInputType.Text));
            pages.Add(z2m);

            return pages;
        }

        /// <summary>
        /// Only the views in the delta are applied; a value that does not parse fails the save.
        /// </summary>
        public bool SavePage(Page pageDelta)
        {
            try
            {
                foreach (AbstractView view in pageDelta.Views)
                {
                    string value = (view as InputView)?.Value;
                    bool isOn = (view as ToggleView)?.IsEnabled ?? false;
                    switch (view.Id)
                    {
                        case PollIntervalId: _controller.PollInterval = Convert.ToInt32(value); break;
                        case DoNotDeleteHsDevicesId: _controller.DoNotDeleteHsDevices = isOn; break;
                        case SetBrightnessFromRgbColorId: _controller.SetBrightnessFromRgbColor = isOn; break;
                        case ColorTemperatureUnitId: _controller.ColorTemperatureUnit = (EColorTemperatureUnit)((SelectListView)view).Selection; break;
                        case MqttBrokerExternalId: _controller.MqttBrokerExternal = isOn; break;
                        case MqttBrokerIpAddressId: _controller.MqttBrokerIpAddress = value; break;
                        case MqttBrokerPortId: _controller.MqttBrokerPort = Convert.ToInt32(value); break;
                        case MqttBrokerUsernameId: _controller.MqttBrokerUsername = value; break;
                        case MqttBrokerPasswordId: _controller.MqttBrokerPassword = value; break;
                        case MqttBrokerLogEnabledId: _controller.MqttBrokerLogEnabled = isOn; break;
                        case Z2MExternalId: _controller.Zigbee2MqttExternal = isOn; break;
                        case Z2MIpAddressId: _controller.Zigbee2MqttIpAddress = value; break;
                        case Z2MBaseTopicId: _controller.Zigbee2MqttBaseTopic = value; break;
                        case Z2MAuthTokenId: _controller.Zigbee2MqttAuthToken = value; break;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
                return false;
            }
        }
    }
}
