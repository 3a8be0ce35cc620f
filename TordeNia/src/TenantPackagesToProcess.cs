/*
 * Collects one tenant's packages into publish lists and matched lists. The lists are get-only but
 * mutable, so callers fill them in place. HasPackagesToPublish checks only the four publish lists,
 * so matched packages alone do not count.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TordeNia.Intune;

namespace TordeNia
{
public class TenantPackagesToProcess
{
    public List<Package> ApplicationsToPublish { get; } = new List<Package>();

    public List<Package> CustomApplicationsToPublish { get; } = new List<Package>();

    public List<Package> CustomUpdatesToPublish { get; } = new List<Package>();

    public List<Package> UpdatesToPublish { get; } = new List<Package>();

    public List<Package> MatchedApplicationPackages { get; } = new List<Package>();

    public List<Package> MatchedUpdatePackages { get; } = new List<Package>();

    public TenantPackagesToProcess(Tenant tenant)
    {
        // tenant must be non-null, and only its Id is kept.
        TenantId = tenant.Id;
    }

    public bool HasPackagesToPublish => ApplicationsToPublish.Any() ||
                                        CustomApplicationsToPublish.Any() ||
                                        UpdatesToPublish.Any() ||
                                        CustomUpdatesToPublish.Any();

    public Guid TenantId { get; }
}
}
