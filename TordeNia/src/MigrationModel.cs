/*
 * Holds migration state as settable properties: DialogResult and MigrationProgress start null, the
 * counts start at zero, and both flags start false.
 */
using static PelbeFen.Enums;
using TorriLor;
using evlaDex.Shared.Models;

namespace TordeNia
{
    public class MigrationModel : Model<MigrationModel>
    {
        public bool? DialogResult { get; set; } = null;
        public int DiscoveredAppsCount { get; set; } = 0;
        public int DiscoveryInterval { get; set; } = 0;
        public string MigrationProgress { get; set; } = null;
        public bool MigrationEnabled { get; set; } = false;
        public bool MigrationAllowed { get; set; } = false;
    }
}
