/*
 * Checks the role names detected for an app registration against the permission sets that
 * IntunePermissionFactory supplies, and produces IntuneRoleState records. The overload that takes
 * a feature level first marks each required permission as present or missing. It then adds records
 * for detected roles found in an over-privileged set and for detected roles that belong to no
 * required set, and logs each record when asked. The overload that takes strings reduces the same
 * check to the expected names that are not present, and returns an empty array when the check
 * passes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static PelbeFen.Enums;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Intune
{
    public static class IntuneRoleValidator
    {
        /// <summary>
        /// Looks up the required and over-privileged permission lists for the subscription level,
        /// then hands them to the private overload.
        /// </summary>
        public static IEnumerable<IntuneRoleState> Validate(IEnumerable<string> detectedRoles, FeatureLevel subscriptionLevel, bool log = true, VelverenLogger logger = null)
        { 
            return Validate(detectedRoles, IntunePermissionFactory.GetRequiredPermissions(subscriptionLevel), IntunePermissionFactory.GetOverPrivilegedRoles(subscriptionLevel), log, logger);
        }
        
        private static IEnumerable<IntuneRoleState> Validate(IEnumerable<string> detectedRoles, IEnumerable<IntunePermission> requiredPermissions, IEnumerable<IntunePermission> overPrivilegedRoles, bool log = true, VelverenLogger logger = null)
        {
            // Only detectedRoles is checked for null; the two permission lists come from the
            // factory.
            if (detectedRoles == null)
                throw new ArgumentNullException(nameof(detectedRoles));

            var currentRoleState = new List<IntuneRoleState>();
            foreach (var requiredPermission in requiredPermissions)
            {
                // The record is named after the permission, not the role. It counts as present
                // when any of the permission's roles exactly equals a detected role; string == is
                // ordinal and case-sensitive. For example, Roles {"A","B"} with detected {"B"}
                // gives IsPresent true.
                var state = new IntuneRoleState(requiredPermission.Permission)
                {
                    IsPresent = requiredPermission.Roles.Any(r => detectedRoles.Any(dr => dr == r))
                };
                currentRoleState.Add(state);
                // A missing required permission is logged as an error and a present one as
                // information; with a null logger nothing is logged.
                if (log)
                {
                    if(state.IsPresent)
                        logger?.LogInformation($"Result of testing for Intune access: [Role: {state.RoleName}] [IsPresent: {state.IsPresent}]");
                    else 
                        logger?.LogError($"Result of testing for Intune access: [Role: {state.RoleName}] [IsPresent: {state.IsPresent}]");
                }
            }
            
            // Validate Over-privileged Instances
            foreach (var overPrivilegedRole in detectedRoles.Where(dr => overPrivilegedRoles.Any(op => op.Roles.Any(r => r == dr))))
            {
                // When a role appears in several over-privileged entries, the first entry that
                // contains it supplies the recommended permission. The Where filter above
                // guarantees that a match exists, so First does not throw.
                var newPermission = overPrivilegedRoles.First(op => op.Roles.Contains(overPrivilegedRole)).Permission;
                currentRoleState.Add(new IntuneRoleState(overPrivilegedRole)
                {
                    IsPresent = true,
                    IsOverPrivileged = true,
                    IsUnneeded = true,
                    RecommendedRole = newPermission
                });
                if (log && logger != null)
                    logger.LogWarning("Identified over-privileged App Registration permission [CurrentRole: " + overPrivilegedRole + "] [RecommendedRole " + newPermission + "]. Please review the following article for minimum required permissions. https://docs.vendor.example/ui-doc-intune-authentication");
            }
            
            // Validate Unneeded Instances
            var unneededRoles = detectedRoles.Where(dr => !requiredPermissions.Any(rp => rp.Roles.Any(r => r == dr)));
            // A detected role that is in an over-privileged set and in no required set gets two
            // records, one from each loop.
            foreach (var unneededRole in unneededRoles)
            {
                currentRoleState.Add(new IntuneRoleState(unneededRole)
                {
                    IsPresent = true,
                    IsUnneeded = true
                });
                if (log && logger != null)
                    logger.LogWarning("Identified unneeded App Registration permission [Role: " + unneededRole +
                                      "] Please review the following article for minimum required permissions. https://docs.vendor.example/ui-doc-intune-authentication");
            }
            
            return currentRoleState;
        }

        /// <summary>
        /// Builds the same present or missing records as the first loop above, with no null check,
        /// no over-privilege or unneeded pass, and no logging.
        /// </summary>
        private static IEnumerable<IntuneRoleState> Validate(IEnumerable<string> detectedRoles, IEnumerable<IntunePermission> requiredPermissions)
        {
            var currentRoleState = new List<IntuneRoleState>();
            foreach (var requiredPermission in requiredPermissions)
            {
                var state = new IntuneRoleState(requiredPermission.Permission)
                {
                    IsPresent = requiredPermission.Roles.Any(r => detectedRoles.Any(dr => dr == r))
                };
                currentRoleState.Add(state);
            }
            return currentRoleState;
        }

        /// <summary>
        /// Uses the required permissions from the factory call that takes no level. It matches each
        /// expected name against the permission names (RoleName), not against the raw detected
        /// roles.
        /// </summary>
        public static IEnumerable<string> Validate(IEnumerable<string> detectedRoles, IEnumerable<string> expectedRoles, bool requireAll = false, VelverenLogger logger = null)
        {
            if(detectedRoles == null)
                throw new ArgumentNullException(nameof(detectedRoles));
            if(expectedRoles == null)
                throw new ArgumentNullException(nameof(expectedRoles));

            var currentRoleState = Validate(detectedRoles, IntunePermissionFactory.GetRequiredPermissions());
            // With requireAll, every expected name must be present; otherwise one present name is
            // enough. An empty expectedRoles passes when requireAll is true, because All is true.
            // It fails when requireAll is false, because Any is false, and the missing list is
            // then empty as well.
            var isValidToken = requireAll 
                ? expectedRoles.All(er => currentRoleState.Any(cr => cr.RoleName == er && cr.IsPresent))  
                : expectedRoles.Any(er => currentRoleState.Any(cr => cr.RoleName == er && cr.IsPresent));  
            
            if(isValidToken)
                logger?.LogDebug($"Testing for Intune access: [RolesToTest: {string.Join(";",expectedRoles)}] [IsValidToken: {isValidToken}]");
            else
                logger?.LogError($"Testing for Intune access: [RolesToTest: {string.Join(";",expectedRoles)}] [IsValidToken: {isValidToken}]");

            // For example, expected {"X","Y"} with only X present returns {"Y"} when requireAll is
            // true. When requireAll is false the check passes and an empty array is returned.
            if (!isValidToken)
            {
                var missingRoles = new List<string>();
                foreach (var expectedRole in expectedRoles)
                {
                    if (!currentRoleState.Any(cr => cr.RoleName == expectedRole && cr.IsPresent))
                        missingRoles.Add(expectedRole);
                }

                return missingRoles;
            }

            return Array.Empty<string>();
        }
    }
}
