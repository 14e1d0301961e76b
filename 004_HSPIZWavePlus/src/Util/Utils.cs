using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HSPI_ZWavePlus.Util
{
    /// <summary>
    /// Helpers shared by the mappings, the pages and the Z-Wave JS UI manager: extra data, version
    /// and type of devices and features, unit conversions, ports and platform checks. The members
    /// taking a ref are also extension methods, so callers may write featRef.GetDeviceVersion().
    /// </summary>
    internal static class Utils
    {
        private const string PED_KEY_VERSION = "version";

        private static IHsController HS => Controller.GetInstance().HS;

        /// <summary>
        /// Returns null when the device or feature has no extra data under that key.
        /// </summary>
        public static string GetExtraData(this int devOrFeatRef, string key)
        {
            var ped = HS.GetPropertyByRef(devOrFeatRef, EProperty.PlugExtraData) as PlugExtraData;
            return GetExtraData(ped, key);
        }

        public static string GetExtraData(this HsFeature feature, string key)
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

        public static void SetExtraData(int devOrFeatRef, string key, string value)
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
        public static Version GetDeviceVersion(this int devOrFeatRef)
        {
            return Version.TryParse(GetExtraData(devOrFeatRef, PED_KEY_VERSION), out Version version) ? version : null;
        }

        public static void SetDeviceVersion(this int devOrFeatRef, Version version)
        {
            SetExtraData(devOrFeatRef, PED_KEY_VERSION, version.ToString());
        }

        public static void SetDeviceType(this int devOrFeatRef, EApiType apiType, int type, int subType, string subTypeDescription, string summary)
        {
            HS.UpdatePropertyByRef(devOrFeatRef, EProperty.DeviceType, new TypeInfo
            {
                ApiType = apiType,
                Type = type,
                SubType = subType,
                SubTypeDescription = subTypeDescription,
                Summary = summary
            });
        }

        public static void RemoveMiscFlag(this int devOrFeatRef, EMiscFlag flag)
        {
            var misc = Convert.ToUInt32(HS.GetPropertyByRef(devOrFeatRef, EProperty.Misc));
            HS.UpdatePropertyByRef(devOrFeatRef, EProperty.Misc, misc & ~(uint)flag);
        }

        /// <summary>
        /// The ref of the feature's device, the ref itself for a device, or 0 when it has none.
        /// </summary>
        public static int GetParentRef(int devOrFeatRef)
        {
            if (HS.IsRefDevice(devOrFeatRef))
            {
                return devOrFeatRef;
            }
            var parents = HS.GetPropertyByRef(devOrFeatRef, EProperty.AssociatedDevices) as HashSet<int>;
            return parents?.FirstOrDefault() ?? 0;
        }

        /// <summary>
        /// "user code" becomes "User Code".
        /// </summary>
        public static string ToTitleCase(this string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return s;
            }
            return CultureInfo.InvariantCulture.TextInfo.ToTitleCase(s);
        }

        /// <summary>
        /// "doorLockMode" becomes "Door Lock Mode".
        /// </summary>
        public static string CamelCaseToTitleCase(string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return s;
            }
            return ToTitleCase(Regex.Replace(s, "(?<=[a-z0-9])(?=[A-Z])", " "));
        }

        public static double ConvertCtoF(double celsius, int decimals)
        {
            return Math.Round(celsius * 9.0 / 5.0 + 32.0, decimals);
        }

        public static double ConvertFtoC(double fahrenheit, int decimals)
        {
            return Math.Round((fahrenheit - 32.0) * 5.0 / 9.0, decimals);
        }

        /// <summary>
        /// Returns the first port of from..to that is not in usedPorts and can be listened on, or 0
        /// when none can.
        /// </summary>
        public static int GetFirstFreePort(int from, int to, List<int> usedPorts)
        {
            for (int port = from; port <= to; port++)
            {
                if (usedPorts != null && usedPorts.Contains(port))
                {
                    continue;
                }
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

        public static bool IsDirectoryEmpty(string path)
        {
            return !Directory.EnumerateFileSystemEntries(path).Any();
        }

        public static bool IsRunningOnWindows()
        {
            return RuntimeInformation.IsOSPlatform(OSPlatform.Windows);
        }

        /// <summary>
        /// True on a Banana Pi board, whose Z-Wave interface sits on the internal UART.
        /// </summary>
        public static bool IsRunningOnBananaPiBoard()
        {
            try
            {
                const string model = "/proc/device-tree/model";
                return !IsRunningOnWindows() && File.Exists(model) && File.ReadAllText(model).IndexOf("Banana Pi", StringComparison.OrdinalIgnoreCase) >= 0;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static List<string> GetSerialPorts()
        {
            return SerialPort.GetPortNames().OrderBy(p => p).ToList();
        }
    }
}
