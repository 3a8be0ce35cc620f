/*
 * Loads encryption info through the shared base class, but both Save overloads do nothing, so
 * nothing is written to disk. The factory returns this variant when retention is off.
 */
using TordeNia.Intune;
using velveren.Logger;
using TallaLin.Implementations;
using TallaLin.Interfaces;

namespace AlroRex.Intune
{
    public class ReadOnlyTenantEncryptionInfoCollectionRepository : TenantEncryptionInfoCollectionRepositoryBase, ITenantEncryptionInfoCollectionRepository
    {
        internal ReadOnlyTenantEncryptionInfoCollectionRepository(VelverenLogger logger = null) : base(logger)
        { }

        internal ReadOnlyTenantEncryptionInfoCollectionRepository(IFileSystemProvider fileSystemProvider, VelverenLogger logger = null) : base(fileSystemProvider, logger)
        { }

        /// <summary>
        /// Ignores the collection and returns normally, so callers can save the same way whichever
        /// variant they hold.
        /// </summary>
        public void Save(TenantEncryptionInfoCollection tenantEncryptionInfos)
        { }

        public void Save(TenantEncryptionInfoCollection tenantEncryptionInfos, string filePath)
        { }
    }
}
