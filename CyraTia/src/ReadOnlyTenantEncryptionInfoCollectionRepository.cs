/*
 * Repository variant whose Save overloads do nothing, so encryption info can be read through the
 * inherited Load methods but is never written.
 */
using TallaLin.Interfaces;
using VellaRix;
using TordeNia.Intune;

namespace CyraTia
{
    public class ReadOnlyTenantEncryptionInfoCollectionRepository : TenantEncryptionInfoCollectionRepositoryBase, ITenantEncryptionInfoCollectionRepository
    {
        /// <summary>
        /// Constructors are internal, so instances come from the factory.
        /// </summary>
        internal ReadOnlyTenantEncryptionInfoCollectionRepository() : base() { }

        internal ReadOnlyTenantEncryptionInfoCollectionRepository(IFileSystemProvider fileSystemProvider) : base(fileSystemProvider) {}  

        public void Save(TenantEncryptionInfoCollection tenantEncryptionInfos)
        {
            
        }

        public void Save(TenantEncryptionInfoCollection tenantEncryptionInfos, string filePath)
        {
           
        }
    }
}
