// Stand-in written for this project for the WMI classes of a ConfigMgr site server (root\DEFAULT), a host that can't
// run here; not the vendor's code. This machine is the site server when the SMS Provider setting names it (its host
// name or localhost, see ManagementScope.cs): a primary site with a software update point. SMSComponent lists its
// components (ComponentName, ComponentType, ControlsAccepted, ServerName as the scope names the server, SiteCode the
// first three letters or digits of that name); SMSComponentManager's Query, Stop and Start report and change the state
// each component holds in this process (Running at first, Stopped after Stop, Running after Start), numbered as the
// callers' state enum numbers them. A component that the site doesn't run on that server is not found.
using System;
using System.Collections.Generic;
using System.Linq;

namespace System.Management
{
    internal static class SiteServer
    {
        internal const string Namespace = @"root\DEFAULT";

        private const uint Service = 1, Thread = 2, AcceptsStop = 1, Running = 2, Stopped = 7;

        private static readonly Dictionary<string, uint> ComponentTypes = new Dictionary<string, uint>(StringComparer.OrdinalIgnoreCase)
        {
            ["SMS_EXECUTIVE"] = Service,
            ["SMS_SITE_COMPONENT_MANAGER"] = Service,
            ["SMS_DISTRIBUTION_MANAGER"] = Thread,
            ["SMS_HIERARCHY_MANAGER"] = Thread,
            ["SMS_POLICY_PROVIDER"] = Thread,
            ["SMS_WSUS_CONFIGURATION_MANAGER"] = Thread,
            ["SMS_WSUS_CONTROL_MANAGER"] = Thread,
            ["SMS_WSUS_SYNC_MANAGER"] = Thread
        };

        private static readonly Dictionary<string, uint> States =
            ComponentTypes.Keys.ToDictionary(name => name, name => Running, StringComparer.OrdinalIgnoreCase);

        private static readonly string[] Methods = { "Query", "Stop", "Start" };

        internal static bool Serves(string className)
        {
            return string.Equals(className, "SMSComponent", StringComparison.OrdinalIgnoreCase) ||
                   string.Equals(className, "SMSComponentManager", StringComparison.OrdinalIgnoreCase);
        }

        internal static bool HasMethod(string className, string methodName)
        {
            return string.Equals(className, "SMSComponentManager", StringComparison.OrdinalIgnoreCase) &&
                   Methods.Contains(methodName, StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>SMSComponent's instances; SMSComponentManager only has methods.</summary>
        internal static IEnumerable<Dictionary<string, object>> Instances(string className, string server)
        {
            if (!string.Equals(className, "SMSComponent", StringComparison.OrdinalIgnoreCase))
                return Enumerable.Empty<Dictionary<string, object>>();
            string siteCode = new string(server.Where(char.IsLetterOrDigit).Take(3).ToArray()).ToUpperInvariant();
            return ComponentTypes.Select(c => new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
            {
                ["ComponentName"] = c.Key,
                ["ComponentType"] = c.Value,
                ["ControlsAccepted"] = AcceptsStop,
                ["ServerName"] = server,
                ["SiteCode"] = siteCode
            });
        }

        /// <summary>SMSComponentManager's method on the component that the in-parameters name: Result is the
        /// component's state for Query, 0 for a Stop or Start carried out.</summary>
        internal static Dictionary<string, object> Invoke(string methodName, ManagementBaseObject inParameters, string server)
        {
            string name = Convert.ToString(inParameters["ComponentName"]);
            string serverName = Convert.ToString(inParameters["ServerName"]);
            if (!ComponentTypes.ContainsKey(name) || !string.Equals(serverName, server, StringComparison.OrdinalIgnoreCase))
                throw new ManagementException("Not found: component " + name + " on " + serverName);

            bool query = string.Equals(methodName, "Query", StringComparison.OrdinalIgnoreCase);
            lock (States)
            {
                if (!query)
                    States[name] = string.Equals(methodName, "Stop", StringComparison.OrdinalIgnoreCase) ? Stopped : Running;
                return new Dictionary<string, object> { ["Result"] = query ? States[name] : 0u };
            }
        }
    }
}
