// Stand-in written for this project for WMI (System.Management), which Mono does not implement; not the
// vendor's code. A scope is a WMI namespace on a machine. Only the local machine can be reached: its root\cimv2
// (see LocalMachine.cs) and, as the ConfigMgr site server that the SMS Provider setting names by this machine's
// name, its root\DEFAULT (see SiteServer.cs). A remote machine or another namespace fails on Connect with a
// ManagementException, as an unreachable WMI server would.
using System;
using System.Collections.Generic;

namespace System.Management
{
    public class ManagementScope
    {
        private readonly string _server;
        private readonly string _namespace;

        internal ManagementScope()
            : this(@"\\.\root\cimv2", null)
        {
        }

        public ManagementScope(string path, ConnectionOptions options)
        {
            // A path reads \\server\namespace; without a server it is the local machine's.
            string rest = path ?? "";
            _server = ".";
            if (rest.StartsWith(@"\\"))
            {
                int end = rest.IndexOf('\\', 2);
                _server = end < 0 ? rest.Substring(2) : rest.Substring(2, end - 2);
                rest = end < 0 ? "" : rest.Substring(end + 1);
            }

            _namespace = rest;
        }

        public bool IsConnected { get; private set; }

        internal bool IsSiteServer => string.Equals(_namespace, SiteServer.Namespace, StringComparison.OrdinalIgnoreCase);

        internal bool Serves(string className) => IsSiteServer ? SiteServer.Serves(className) : LocalMachine.Serves(className);

        internal IEnumerable<Dictionary<string, object>> Instances(string className) =>
            IsSiteServer ? SiteServer.Instances(className, _server) : LocalMachine.Instances(className);

        internal Dictionary<string, object> Invoke(string methodName, ManagementBaseObject inParameters) =>
            SiteServer.Invoke(methodName, inParameters, _server);

        public void Connect()
        {
            if (!IsLocal(_server))
                throw new ManagementException("The RPC server is unavailable: no WMI service answers at \\\\" + _server + ".");
            if (!string.Equals(_namespace, @"root\cimv2", StringComparison.OrdinalIgnoreCase) && !IsSiteServer)
                throw new ManagementException("Invalid namespace: " + _namespace);
            IsConnected = true;
        }

        internal void EnsureConnected()
        {
            if (!IsConnected)
                Connect();
        }

        private static bool IsLocal(string server)
        {
            return server == "." || string.Equals(server, "localhost", StringComparison.OrdinalIgnoreCase) ||
                   string.Equals(server, Environment.MachineName, StringComparison.OrdinalIgnoreCase);
        }
    }

    public class ConnectionOptions
    {
        public AuthenticationLevel Authentication { get; set; }

        public string Username { get; set; }

        public string Password { get; set; }
    }

    public enum AuthenticationLevel
    {
        PacketPrivacy = 6
    }

    public class ManagementPath
    {
        public ManagementPath(string path)
        {
            Path = path;
        }

        internal string Path { get; }
    }

    public class ObjectQuery
    {
        public ObjectQuery(string queryString)
        {
            QueryString = queryString;
        }

        internal string QueryString { get; }
    }

    public class ObjectGetOptions
    {
    }

    public class InvokeMethodOptions
    {
    }

    public class ManagementException : Exception
    {
        public ManagementException(string message)
            : base(message)
        {
        }
    }
}
