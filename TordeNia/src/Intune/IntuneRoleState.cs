/*
 * Tracks, for one named role, whether it is present, over-privileged or unneeded, with an optional
 * recommended role. The name must be non-null and can be changed only within the assembly.
 */
using System;

namespace TordeNia.Intune
{
    public class IntuneRoleState
    {
        public string RecommendedRole { get; set; } = string.Empty;
        public IntuneRoleState(string role)
        {
            if (role == null)
                throw new ArgumentNullException("role");

            RoleName = role;
        }

        public string RoleName { get; internal set; }
        public bool IsOverPrivileged { get; set; }

        public bool IsPresent { get; set; }

        public bool IsUnneeded { get; set; }


        public override string ToString()
        {
            // For example: Reader, IsPresent: True, IsOverPrivileged: False, IsUneeded: False.
            return string.Format("{0}, IsPresent: {1}, IsOverPrivileged: {2}, IsUneeded: {3}", RoleName, IsPresent, IsOverPrivileged, IsUnneeded);
        }
    }
}
