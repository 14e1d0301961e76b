using System;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;

namespace HSPI_ZWavePlus
{
  /// <summary>
  /// Reads what the older Z-Wave plugin left on the server: its devices and its security keys.
  /// Its data format is not known here, so this does only what the callers need: a legacy device
  /// is a device of the "Z-Wave" interface whose address is "HOMEID-NODE" (node with or without
  /// leading zeros); its features are not matched, and its event actions are not converted; the
  /// keys are read from its INI file (LEGACY_INI_FILE, section "Settings").
  /// </summary>
  internal static class LegacyPlugin
  {
    public const string LEGACY_INTERFACE = "Z-Wave";
    public const string LEGACY_INI_FILE = "Z-Wave.ini";
    private const string LEGACY_INI_SECTION = "Settings";

    private static IHsController HS => Controller.GetInstance().HS;

    /// <summary>
    /// Returns the ref of the legacy device of that node, or 0 when there is none.
    /// </summary>
    public static int FindLegacyDeviceRef(string homeId, int nodeId)
    {
      foreach (var devRef in HS.GetRefsByInterface(LEGACY_INTERFACE, true))
      {
        var address = (HS.GetPropertyByRef(devRef, EProperty.Address) as string) ?? "";
        var parts = address.Split('-');
        if (parts.Length == 2 && string.Equals(parts[0], homeId, StringComparison.OrdinalIgnoreCase)
            && int.TryParse(parts[1], out int node) && node == nodeId)
        {
          return devRef;
        }
      }
      return 0;
    }

    /// <summary>
    /// Legacy features are not matched (their format is not known): always 0, so the mappings
    /// create new features.
    /// </summary>
    public static int FindLegacyFeatureRef(int devRef, string homeId, int nodeId, int endpoint, int ccId, int type, int subType, int scale)
    {
      return 0;
    }

    /// <summary>
    /// Legacy event actions are not converted (their format is not known): always false, which
    /// the page reports as nothing converted.
    /// </summary>
    public static bool ConvertLegacyEventActions(string homeId)
    {
      Logger.LogWarning($"No legacy Z-Wave event actions found to convert for network {homeId}");
      return false;
    }

    /// <summary>
    /// Empty strings for the keys the legacy INI does not hold.
    /// </summary>
    public static void GetLegacySecurityKeys(out string s0, out string s2Unauthenticated, out string s2Authenticated, out string s2AccessControl)
    {
      s0 = HS.GetINISetting(LEGACY_INI_SECTION, "s0_key", "", LEGACY_INI_FILE);
      s2Unauthenticated = HS.GetINISetting(LEGACY_INI_SECTION, "s2_unauthenticated_key", "", LEGACY_INI_FILE);
      s2Authenticated = HS.GetINISetting(LEGACY_INI_SECTION, "s2_authenticated_key", "", LEGACY_INI_FILE);
      s2AccessControl = HS.GetINISetting(LEGACY_INI_SECTION, "s2_access_control_key", "", LEGACY_INI_FILE);
    }
  }
}
