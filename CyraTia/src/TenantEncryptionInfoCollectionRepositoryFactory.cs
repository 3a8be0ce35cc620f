/*
 * Chooses the repository variant: the writing one when retainEncryptionInfo is true, otherwise the
 * read-only one whose Save does nothing; both load through the shared base.
 */
using TallaLin.Implementations;
using TallaLin.Interfaces;

namespace CyraTia
{
    public static class TenantEncryptionInfoCollectionRepositoryFactory
    {
        public static ITenantEncryptionInfoCollectionRepository GetInstance(bool retainEncryptionInfo)
        {
            // The one-argument overload supplies a FileSystemProvider instance.
            return GetInstance(retainEncryptionInfo, new FileSystemProvider());
        }

        public static ITenantEncryptionInfoCollectionRepository GetInstance(bool retainEncryptionInfo, IFileSystemProvider fileSystemProvider)
        {
            if (retainEncryptionInfo)
            {
                return new TenantEncryptionInfoCollectionRepository(fileSystemProvider);
            }
            else
            {
                return new ReadOnlyTenantEncryptionInfoCollectionRepository(fileSystemProvider);
            }
        }
    }
}
