using HomeSeer.PluginSdk.Features;
using System.Collections.Generic;

namespace HSPI_ZigbeePlus.FeaturePages
{
    /// <summary>
    /// Adapter settings to be saved
    /// </summary>
    public class SaveAdapterSettingsJsonRequest : JsonRequest
    {
        /// <summary>
        /// Key for serial port field
        /// </summary>
        protected const string SerialPortKey = "serial-port";

        /// <summary>
        /// Key for adapter type field
        /// </summary>
        protected const string AdapterTypeKey = "adapter-type";

        /// <summary>
        /// Serial port number as string
        /// </summary>
        public string SerialPort
        {
            get => Get(SerialPortKey);
            private set => Put(SerialPortKey, value);
        }

        /// <summary>
        /// Adapter type as string
        /// </summary>
        public string AdapterType
        {
            get => Get(AdapterTypeKey);
            private set => Put(AdapterTypeKey, value);
        }

        /// <summary>
        /// Both serial-port and adapter-type must be present, or KeyNotFoundException is thrown
        /// naming the missing key. Both values are returned exactly as sent, as unparsed strings.
        /// </summary>
        public SaveAdapterSettingsJsonRequest(JsonRequest request) : base(request)
        {
            // Checked first, so when both keys are missing the exception names serial-port.
            if (!request.Contains(SerialPortKey)) { throw new KeyNotFoundException($"{SerialPortKey} key not found in data"); }
            if (!request.Contains(AdapterTypeKey)) { throw new KeyNotFoundException($"{AdapterTypeKey} key not found in data"); }
        }
    }
}
