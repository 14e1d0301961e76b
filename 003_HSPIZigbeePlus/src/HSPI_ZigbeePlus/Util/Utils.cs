using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO.Ports;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HSPI_ZigbeePlus.Util
{
    /// <summary>
    /// Helpers shared by the mappings, the pages and the bridge process manager: extra data of
    /// devices and features, unit conversions, ports and platform checks.
    /// </summary>
    internal static class Utils
    {
        private const string PED_KEY_VERSION = "version";

        private static IHsController HS => Controller.GetInstance().HS;

        /// <summary>
        /// Returns null when the device or feature has no extra data under that key.
        /// </summary>
        public static string GetExtraData(int devOrFeatRef, string key)
        {
            var ped = HS.GetPropertyByRef(devOrFeatRef, EProperty.PlugExtraData) as PlugExtraData;
            return GetExtraData(ped, key);
        }

        public static string GetExtraData(HsFeature feature, string key)
        {
            return GetExtraData(feature?.PlugExtraData, key);
        }

        private static string GetExtraData(PlugExtraData ped, string key)
        {
            if (ped != null && ped.ContainsNamed(key))
            {
                return ped[key];
            }
            return null;
        }

        private static void SetExtraData(int devOrFeatRef, string key, string value)
        {
            var ped = HS.GetPropertyByRef(devOrFeatRef, EProperty.PlugExtraData) as PlugExtraData ?? new PlugExtraData();
            if (ped.ContainsNamed(key))
            {
                ped[key] = value;
            }
            else
            {
                ped.AddNamed(key, value);
            }
            HS.UpdatePropertyByRef(devOrFeatRef, EProperty.PlugExtraData, ped);
        }

        /// <summary>
        /// The plugin version that last set up the device's controls and graphics, or null when none
        /// is stored or it does not parse.
        /// </summary>
        public static Version GetDeviceVersion(int devOrFeatRef)
        {
            return Version.TryParse(GetExtraData(devOrFeatRef, PED_KEY_VERSION), out Version version) ? version : null;
        }

        public static void SetDeviceVersion(int devOrFeatRef, Version version)
        {
            SetExtraData(devOrFeatRef, PED_KEY_VERSION, version.ToString());
        }

        public static void SetDeviceType(int devOrFeatRef, EApiType apiType = EApiType.Feature, int type = 0, int subType = 0)
        {
            HS.UpdatePropertyByRef(devOrFeatRef, EProperty.DeviceType, new TypeInfo { ApiType = apiType, Type = type, SubType = subType });
        }

        /// <summary>
        /// "color_temp" becomes "Color Temp".
        /// </summary>
        public static string SnakeCaseToTitleCase(string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return s;
            }
            return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(s.Replace('_', ' ').ToLowerInvariant());
        }

        public static double ConvertCtoF(double celsius, int decimals)
        {
            return Math.Round(celsius * 9.0 / 5.0 + 32.0, decimals);
        }

        public static double ConvertFtoC(double fahrenheit, int decimals)
        {
            return Math.Round((fahrenheit - 32.0) * 5.0 / 9.0, decimals);
        }

        public static int ConvertMiredToKelvin(int mired)
        {
            return (int)Math.Round(1000000.0 / mired);
        }

        public static int ConvertKelvinToMired(int kelvin)
        {
            return (int)Math.Round(1000000.0 / kelvin);
        }

        /// <summary>
        /// Scales a value of the device's min..max range to 0..100; e.g. 127 of 0..254 is 50.
        /// </summary>
        public static double CustomScaleValueToPercent(double value, double min, double max, int decimals)
        {
            return Math.Round((value - min) * 100.0 / (max - min), decimals);
        }

        public static double PercentToCustomScaleValue(double percent, double min, double max, int decimals)
        {
            return Math.Round(min + percent * (max - min) / 100.0, decimals);
        }

        /// <summary>
        /// Returns the first port of from..to that can be listened on, or 0 when none can.
        /// </summary>
        public static int GetFirstFreePort(int from, int to)
        {
            for (int port = from; port <= to; port++)
            {
                try
                {
                    var listener = new TcpListener(IPAddress.Any, port);
                    listener.Start();
                    listener.Stop();
                    return port;
                }
                catch (SocketException)
                {
                }
            }
            return 0;
        }

        public static bool IsRunningOnWindows()
        {
            return RuntimeInformation.IsOSPlatform(OSPlatform.Windows);
        }

        public static List<string> GetSerialPorts()
        {
            return SerialPort.GetPortNames().OrderBy(p => p).ToList();
        }

        /// <summary>
        /// True when a TCP connection to the adapter's port opens within 3 seconds.
        /// </summary>
        public static async Task<bool> IsZigbeeInterface(string ip, int port)
        {
            using (var client = new TcpClient())
            {
                var connect = client.ConnectAsync(ip, port);
                if (await Task.WhenAny(connect, Task.Delay(3000)) != connect)
                {
                    return false;
                }
                await connect;
                return client.Connected;
            }
        }
    }
}
