/*
 * Checks whether a registry rule allows access to the built-in Users group by matching its
 * identity against that group's well-known SID translated to an NTAccount name.
 */
using System;
using System.Security.AccessControl;
using System.Security.Principal;

namespace TorriLor
{
    public static class RegistryAccessRuleExtension
    {
        public static bool IsBuiltinUsersAllowRule(this RegistryAccessRule rule)
        {
            return rule.AccessControlType.Equals(AccessControlType.Allow) && rule.IdentityReference == 
                    new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null).Translate(typeof(NTAccount));
        }
    }
}
