/*
 * Value type pairing a permission name with its roles. The constructor rejects null for either,
 * though default(IntunePermission) still holds both as null, and ToString returns just the
 * permission name.
 */
using System;

namespace TordeNia.Intune
{
    public struct IntunePermission
    {
        public IntunePermission(string permission, string[] roles)
        {
            if (permission == null)
                throw new ArgumentNullException("permission");
            if (roles == null)
                throw new ArgumentNullException("roles");
            Permission = permission;
            Roles = roles;
        }

        public string Permission { get; private set; }
        public string[] Roles { get; private set; }

        public override string ToString()
        {
            return Permission;
        }
    }
}
