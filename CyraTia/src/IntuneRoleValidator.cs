/*
 * Checks an app registration's role claims against the Intune permissions that a subscription
 * level needs. The factory supplies the required and over-privileged permission sets, and the
 * private overloads turn them into a list of role states. Each required permission is marked
 * present or missing. Each detected claim that matches an over-privileged set or matches no
 * required set gets an extra entry. The boolean overload reduces the states to one pass or fail
 * answer for a caller's list of permission names.
 */
using Microsoft.Identity.Client;
using Newtonsoft.Json.Linq;
using PelbeFen;
using TorriLor;
using VellaRix;
using TordeNia;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;

namespace CyraTia
{
    public static class IntuneRoleValidator
    {
        public static IEnumerable<IntuneRoleState> Validate(IEnumerable<Claim> detectedRoles, Enums.FeatureLevel subscriptionLevel, bool log = true)
            => Validate(detectedRoles, IntunePermissionFactory.GetRequiredPermissions(subscriptionLevel), IntunePermissionFactory.GetOverPrivilegedRoles(subscriptionLevel), log);    

        /// <summary>
        /// Builds the states in three passes over the input: required permissions first, then
        /// over-privileged claims, then unneeded claims. A claim that is over-privileged and also
        /// outside every required set gets two entries, one from each of the last two passes.
        /// </summary>
        private static IEnumerable<IntuneRoleState> Validate(IEnumerable<Claim> detectedRoles, IEnumerable<IntunePermission> requiredPermissions, IEnumerable<IntunePermission> overPrivilegedRoles, bool log = true)
        {
            if (detectedRoles == null)
            {
                throw new ArgumentNullException(nameof(detectedRoles));
            }

            List<IntuneRoleState> currentRoleState = new List<IntuneRoleState>();

            foreach (IntunePermission perm in requiredPermissions)
            {
                // A required permission counts as present when any one of its role names equals
                // any claim value. Entries here are named after the permission, not after the
                // claim.
                var stateChange = new IntuneRoleState(perm.Permission) { IsPresent = perm.Roles.Any(r => detectedRoles.Any(dr => dr.Value == r)) };

                currentRoleState.Add(stateChange);

                if(log)
                    Logger.Write($"Result of testing for Intune access: [Role: {stateChange.RoleName}] [IsPresent: {stateChange.IsPresent}]", stateChange.IsPresent ? Logger.Severity.Information : Logger.Severity.Errors);
            }

            foreach (var overPrivilegedRole in detectedRoles.Where(dr => overPrivilegedRoles.Any(op => op.Roles.Any(r => r == dr.Value))))
            {
                // If several over-privileged sets contain this claim, the recommendation comes
                // from the first of them.
                var permission = overPrivilegedRoles.First(op => op.Roles.Contains(overPrivilegedRole.Value)).Permission;

                currentRoleState.Add(new IntuneRoleState(overPrivilegedRole.Value) { IsPresent = true, IsOverPrivileged = true, IsUnneeded = true, RecommendedRole = permission });

                if (log)
                    Logger.Write($"Identified over-privileged App Registration permission [CurrentRole: {overPrivilegedRole.Value}] [RecommendedRole {permission}]. Please review the following article for minimum required permissions. https://vendor.example/ui-doc-intune-authentication", Logger.Severity.Warning);
            }

            // A claim found in no required set's role list is flagged, even if the same value was
            // already reported as over-privileged.
            foreach (var unNeededPermission in detectedRoles.Where(dr => !requiredPermissions.Any(rp => rp.Roles.Any(r => r == dr.Value))))
            {
                currentRoleState.Add(new IntuneRoleState(unNeededPermission.Value) { IsPresent = true, IsUnneeded = true});
                
                if (log)
                    Logger.Write($"Identified unneeded App Registration permission [Role: {unNeededPermission.Value}] Please review the following article for minimum required permissions. https://vendor.example/ui-doc-intune-authentication", Logger.Severity.Warning);
            }

            return currentRoleState;
        }

        /// <summary>
        /// Reduced form of the logging overload, covering only the required pass. It has no null
        /// check and writes no log.
        /// </summary>
        private static IEnumerable<IntuneRoleState> Validate(IEnumerable<Claim> detectedRoles, IEnumerable<IntunePermission> requiredPermissions)
        {
            List<IntuneRoleState> currentRoleState = new List<IntuneRoleState>();

            foreach (IntunePermission perm in requiredPermissions)
            {
                var stateChange = new IntuneRoleState(perm.Permission) { IsPresent = perm.Roles.Any(r => detectedRoles.Any(dr => dr.Value == r)) };
                
                currentRoleState.Add(stateChange);
            }

            return currentRoleState;
        }

        public static bool Validate(IEnumerable<Claim> detectedRoles, IEnumerable<string> expectedRoles, bool requireAll = false)
        {
            if (detectedRoles == null)
            {
                throw new ArgumentNullException(nameof(detectedRoles));
            }
            if (expectedRoles == null)
            {
                throw new ArgumentNullException(nameof(expectedRoles));
            }

            // Uses the parameterless factory call, so the result does not depend on a subscription
            // level.
            var currentRoleState = Validate(detectedRoles, IntunePermissionFactory.GetRequiredPermissions());

            // The expected values are matched against permission names, not claim values. With
            // expected A and B and only A present, the result is true by default and false when
            // requireAll is set. An empty expected list gives true when requireAll is set and
            // false otherwise.
            var isValidPermissions = requireAll? expectedRoles.All(er => currentRoleState.Any(cr => cr.RoleName == er && cr.IsPresent)) : expectedRoles.Any(er => currentRoleState.Any(cr => cr.RoleName == er && cr.IsPresent));

            Logger.Write($"Testing for Intune access: [RolesToTest: {string.Join(";",expectedRoles)}] [IsValidToken: {isValidPermissions}]", isValidPermissions ? Logger.Severity.Information : Logger.Severity.Errors);

            return isValidPermissions;
        }
    }
}
