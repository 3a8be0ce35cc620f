// Stand-in written for this project for Windows integrated sign-in (Negotiate/NTLM) of the HttpListener that the
// OWIN self-host listens with: Mono's listener has none. Like Windows for a local caller, it names a loopback caller
// by the local account that owns the caller's TCP socket, as the kernel reports it (/proc/net/tcp, /proc/net/tcp6,
// /etc/passwd). Remote callers and callers the kernel does not name stay anonymous. Not the vendor's code.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Principal;

namespace Microsoft.Owin.Hosting
{
    internal static class LocalWindowsSignIn
    {
        /// <summary>
        /// The listener's user of the request; under Mono, when the listener asks for Windows sign-in, the
        /// local account that owns a loopback caller's socket, or null (anonymous).
        /// </summary>
        public static IPrincipal GetUser(HttpListener listener, HttpListenerContext context)
        {
            if (context.User != null
                || (listener.AuthenticationSchemes & AuthenticationSchemes.IntegratedWindowsAuthentication) == 0
                || Type.GetType("Mono.Runtime") == null)
            {
                return context.User;
            }
            var client = context.Request.RemoteEndPoint;
            var server = context.Request.LocalEndPoint;
            if (client == null || server == null || !IPAddress.IsLoopback(Unmap(client.Address)))
            {
                return null;
            }
            var uid = FindSocketOwner("/proc/net/tcp", client, server) ?? FindSocketOwner("/proc/net/tcp6", client, server);
            var userName = uid == null || !File.Exists("/etc/passwd") ? null : File.ReadLines("/etc/passwd")
                .Select(line => line.Split(':'))
                .FirstOrDefault(fields => fields.Length > 2 && fields[2] == uid)?[0];
            return string.IsNullOrEmpty(userName) ? null : new WindowsPrincipal(new WindowsIdentity(userName));
        }

        /// <summary>The uid of the socket whose own end is <paramref name="client"/> and whose peer is <paramref name="server"/>.</summary>
        private static string FindSocketOwner(string table, IPEndPoint client, IPEndPoint server)
        {
            if (!File.Exists(table))
            {
                return null;
            }
            // Columns: sl local_address rem_address st tx_queue:rx_queue tr:tm->when retrnsmt uid timeout inode ...
            foreach (var line in File.ReadLines(table).Skip(1))
            {
                var fields = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                // A socket no process holds (time-wait, orphaned) shows inode 0 and no owner.
                if (fields.Length > 9 && fields[9] != "0" && Matches(fields[1], client) && Matches(fields[2], server))
                {
                    return fields[7];
                }
            }
            return null;
        }

        /// <summary>Compares a table address, "HEX:PORT" with the address in 32-bit words of host byte order.</summary>
        private static bool Matches(string tableAddress, IPEndPoint endPoint)
        {
            var parts = tableAddress.Split(':');
            var bytes = new byte[parts[0].Length / 2];
            for (int i = 0; i < bytes.Length; i += 4)
            {
                var word = uint.Parse(parts[0].Substring(i * 2, 8), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                Array.Copy(BitConverter.GetBytes(word), 0, bytes, i, 4);
            }
            return int.Parse(parts[1], NumberStyles.HexNumber, CultureInfo.InvariantCulture) == endPoint.Port
                && Unmap(new IPAddress(bytes)).Equals(Unmap(endPoint.Address));
        }

        private static IPAddress Unmap(IPAddress address)
        {
            return address.IsIPv4MappedToIPv6 ? address.MapToIPv4() : address;
        }
    }
}
