using System;
using NetFwTypeLib;

namespace HSPI_ZigbeePlus.Util
{
    /// <summary>
    /// Adds an inbound allow rule to the Windows Firewall through its COM policy object. Windows
    /// only: the callers check Utils.IsRunningOnWindows first.
    /// </summary>
    internal static class WindowsFirewallUtility
    {
        private const int NET_FW_IP_PROTOCOL_TCP = 6;

        /// <summary>
        /// Lets the program at applicationPath accept TCP connections; a rule of the same name and
        /// program is not added twice.
        /// </summary>
        public static void AddRuleForTcp(string name, string applicationPath)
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
            rule.Protocol = NET_FW_IP_PROTOCOL_TCP;
            rule.Direction = NET_FW_RULE_DIRECTION_.NET_FW_RULE_DIR_IN;
            rule.InterfaceTypes = "All";
            rule.Action = NET_FW_ACTION_.NET_FW_ACTION_ALLOW;
            rule.Enabled = true;
            policy.Rules.Add(rule);
        }
    }
}
