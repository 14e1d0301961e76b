/*
 * Fetches a JSON list of systems from a remote lookup service and maps each entry onto HsSystem
 * through the JsonProperty names below. GetHsSystems does the download and deserialization and
 * never throws: any network or parse error is logged and an empty list comes back. Callers such as
 * GetZNetSystems can therefore filter the result without a null check.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace HSPI_ZWavePlus.Util {

    public class FindHsSystems {
        public static List<HsSystem> GetHsSystems() {
            List<HsSystem> systems = new List<HsSystem>();
            try {
                WebClient webClient = new WebClient();
                var response = webClient.DownloadString("https://find.example/findsystems/iplist.aspx?json=true");
                FindHsSystemsResult result = JsonConvert.DeserializeObject<FindHsSystemsResult>(response);
                // A body that parses to null, or has no Systems array, leaves the empty list in
                // place.
                if (result?.Systems != null) {
                    systems = result.Systems;
                }
            } catch (Exception ex) {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return systems;
        }
        
        public static List<HsSystem> GetZNetSystems() {
            // Matching is exact and case-sensitive, so a device value of "ZNet" is left out, and
            // an entry with a null Device is skipped.
            return GetHsSystems().Where(o => o.Device == "znet").ToList();
        }
    }

    public class FindHsSystemsResult {
        [JsonProperty("Name")]
        public string Name { get; set; }

        [JsonProperty("Version")]
        public string Version { get; set; }

        [JsonProperty("Systems")]
        public List<HsSystem> Systems { get; set; }
    }

    public class HsSystem {
        [JsonProperty("wanip")]
        public string WanIp { get; set; }
        [JsonProperty("localip")]
        public string LocalIp { get; set; }
        [JsonProperty("machine")]
        public string Machine { get; set; }
        [JsonProperty("port_num")]
        public int PortNum { get; set; }
        [JsonProperty("port_num_tools")]
        public int PortNumTools { get; set; }
        [JsonProperty("last_seen")]
        public string LastSeen { get; set; }
        [JsonProperty("licenseID")]
        public string LicenseID { get; set; }
        [JsonProperty("IsSystem")]
        public bool IsSystem { get; set; }
        [JsonProperty("IsTools")]
        public bool IsTools { get; set; }
        [JsonProperty("device")]
        public string Device { get; set; }

    }
}
