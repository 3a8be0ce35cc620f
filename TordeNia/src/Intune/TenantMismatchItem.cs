/*
 * Holds the expected and actual tenant for one Win32 app id together with a MismatchType. It also
 * records display name, version, operation, last publish date and assignment data. String fields
 * start empty rather than null, and LastPublishedDate stays null when unknown.
 */
using System;
using evlaDex.Shared.Models;

namespace TordeNia.Intune
{
    public class TenantMismatchItem : Model<TenantMismatchItem>
    {
        public string Win32AppId { get; set; } = string.Empty;
        public string DisplayName { get; set; } = string.Empty;
        public MismatchType MismatchType { get; set; }
        public string ExpectedTenant { get; set; } = string.Empty;
        public string ActualTenant { get; set; } = string.Empty;
        public DateTime? LastPublishedDate { get; set; }
        public string Operation { get; set; } = string.Empty;
        public string Version { get; set; } = string.Empty;
        public bool HasAllUsersAssignment { get; set; }
        public bool HasAllDevicesAssignment { get; set; }
        public int AssignmentCount { get; set; }
    }
}
