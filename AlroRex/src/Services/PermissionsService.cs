using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System;
using System.Diagnostics;
using System.Linq;
using System.Security.Principal;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Resolves a caller's roles the way <see cref="AuthorizeLocalGroupMemberAttribute"/> does:
    /// the role groups, the legacy alias groups and the built-in Administrators group, expanded by
    /// <see cref="VelverenRoleMetadata.ExpandRoles"/>.
    /// </summary>
    public class PermissionsService : IPermissionsService
    {
        private readonly VelverenLogger _logger;

        public PermissionsService(ILoggerFactory loggerFactory)
        {
            _logger = loggerFactory?.CreateInstance(nameof(PermissionsService));
        }

        public void EnsureLocalGroupsExist()
        {
            foreach (string group in VelverenRoleMetadata.ManagedGroupRoles.Select(r => r.GetGroupName()).Distinct(StringComparer.OrdinalIgnoreCase))
            {
                // "net localgroup NAME" exits with 0 only when the group exists.
                if (RunNet($"localgroup \"{group}\"") == 0)
                {
                    continue;
                }
                int exitCode = RunNet($"localgroup \"{group}\" /add");
                _logger?.LogInformation($"Creating the local group '{group}' ended with exit code {exitCode}.");
            }
        }

        public PermissionsResponse GetCallerPermissions(IPrincipal principal)
        {
            Func<string, bool> isInRole = group => principal != null && principal.IsInRole(group);
            var held = VelverenRoleMetadata.ManagedGroupRoles
                .Where(role => isInRole(role.GetGroupName()))
                .Concat(VelverenRoleMetadata.ResolveLegacyAliasRoles(isInRole))
                .ToList();
            bool isLocalAdmin = principal is WindowsPrincipal windowsPrincipal
                && windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator);
            if (isLocalAdmin)
            {
                held.Add(VelverenRole.LocalAdmin);
            }
            var granted = VelverenRoleMetadata.ExpandRoles(held);

            return new PermissionsResponse
            {
                UserName = principal?.Identity?.Name,
                ServerName = Environment.MachineName,
                IsLocalAdmin = isLocalAdmin,
                AuthenticationType = principal?.Identity?.AuthenticationType,
                Permissions = VelverenRoleMetadata.AllRoles.Select(role => new PermissionInfo
                {
                    Role = role.ToString(),
                    FriendlyName = role.GetFriendlyName(),
                    Description = role.GetRoleDescription(),
                    DirectlyHeld = held.Contains(role),
                    Granted = granted.Contains(role)
                }).ToList()
            };
        }

        private static int RunNet(string arguments)
        {
            var startInfo = new ProcessStartInfo("net.exe", arguments)
            {
                UseShellExecute = false,
                CreateNoWindow = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            using (Process process = Process.Start(startInfo))
            {
                process.StandardOutput.ReadToEnd();
                process.StandardError.ReadToEnd();
                process.WaitForExit();
                return process.ExitCode;
            }
        }
    }
}
