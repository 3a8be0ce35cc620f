/*
 * Chooses which repository variant to return. When retainEncryptionInfo is true, saves are written
 * to disk. Otherwise the read-only variant still loads existing data but ignores saves. The first
 * overload supplies a default FileSystemProvider.
 */
using TallaLin.Implementations;
using TallaLin.Interfaces;
using velveren.Logger;

namespace AlroRex.Intune
{
    public static class TenantEncryptionInfoCollectionRepositoryFactory
    {
        public static ITenantEncryptionInfoCollectionRepository GetInstance(bool retainEncryptionInfo, VelverenLogger logger = null)
        {
            return GetInstance(retainEncryptionInfo, new FileSystemProvider(), logger);
        }
        
        public static ITenantEncryptionInfoCollectionRepository GetInstance(bool retainEncryptionInfo, IFileSystemProvider fileSystemProvider, VelverenLogger logger = null)
        {
            if(retainEncryptionInfo)
                return new TenantEncryptionInfoCollectionRepository(fileSystemProvider, logger);
            return new ReadOnlyTenantEncryptionInfoCollectionRepository(fileSystemProvider, logger);
        }
    }
}
