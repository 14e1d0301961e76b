using System;
using NetFwTypeLib;

namespace HSPI_ZWavePlus.Util
{
    /// <summary>
    /// Adds an inbound allow rule to the Windows Firewall through its COM policy object. Windows
    /// only: the caller checks Utils.IsRunningOnWindows first.
    /// </summary>
    internal static class WindowsFirewallUtility
    {
        /// <summary>
        /// Lets the program at applicationPath accept connections; a rule of the same name and
        /// program is not added twice.
        /// </summary>
        public static void AddRule(string name, string applicationPath)
        {
            var policy = (INetFwPolicy2)Activator.CreateInstance(Type.GetTypeFromProgID("HNetCfg.FwPolicy2"));

            foreach (INetFwRule existing in policy.Rules)
            {
                if (existing.Name == name && string.Equals(existing.ApplicationName, applicationPath, StringComparison.OrdinalIgnoreCase))
                {
                    return;
                }
            }

            var rule = (INetFwRule)Activator.CreateInstance(Type.GetTypeFromProgID("HNetCfg.FWRule"));
            rule.Name = name;
            rule.ApplicationName = applicationPath;
            rule.Direction = NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN;
            rule.InterfaceTypes = "All";
            rule.Action = NET_FW_ACTION_.NET_FW_ACTION_ALLOW;
            rule.Enabled = true;
            policy.Rules.Add(rule);
        }
    }
}
