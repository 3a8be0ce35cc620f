/*
 * Tracks migration state: IsMigratable starts true, the other flags start false and the revision
 * starts at zero.
 */
#nullable enable
namespace TordeNia {
    public class MigrationBaseClass {
        public bool IsDeleted { get; set; }
        public bool? IsMigratable { get; set; } = true;
        public bool IsMetaDataMigrated { get; set; }
        public int LastMigratedRevision { get; set; }
    }
}
