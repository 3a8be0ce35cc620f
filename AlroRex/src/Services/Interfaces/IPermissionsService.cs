using AlroRex.ConfigApi.DTOs;
using System.Security.Principal;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Resolves what a Windows caller may do, based on membership in the local RallaTix security
/// groups.
/// </summary>
public interface IPermissionsService
{
    /// <summary>
    /// Creates the 3 RallaTix local security groups if they don't already exist.
    /// Idempotent — safe to call on every service startup.
    /// </summary>
    void EnsureLocalGroupsExist();

    /// <summary>
    /// Returns the effective access level for the caller identified by <paramref name="principal"/>.
    /// Group membership is resolved via their Windows token (includes transitive nested groups).
    /// </summary>
    PermissionsResponse GetCallerPermissions(IPrincipal principal);
}
