using LiteDB;

namespace TordeNia.Intune
{
    /// <summary>
    /// Per-tenant record of package encryption data, keyed by ID in a LiteDB collection.
    /// </summary>
    public class TenantEncryptionInfo
    {
        /// <summary>
        ///     Constructor
        /// </summary>
        /// <param name="id">The key used to store this type in LiteDB</param>
        public TenantEncryptionInfo(System.Guid id)
        {
            // ID has a private setter so the key cannot change after the record is stored.
            ID = id;
        }

        /// <summary>
        ///     The key used to store this type in a LiteDB collection
        /// </summary>
        public System.Guid ID { get; private set; }

        /// <summary>
        ///     The last time that this tenants package encryption info was seen
        /// </summary>
        public System.DateTime LastTimeSeen { get; set; }

        /// <summary>
        ///     A list of package encryption infos
        /// </summary>
        public PackageEncryptionInfoCollection PackageEncryptionInfos { get; } =
            new PackageEncryptionInfoCollection();
    }
}
