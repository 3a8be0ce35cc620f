/*
 * Declares loading and saving of a tenant encryption info collection, each with one overload that
 * takes an explicit file path and one that takes none.
 */
using TordeNia.Intune;

namespace AlroRex.Intune
{
    public interface ITenantEncryptionInfoCollectionRepository
    {
        TenantEncryptionInfoCollection Load();
        TenantEncryptionInfoCollection Load(string filePath);
        void Save(TenantEncryptionInfoCollection intuneAppEncryptionInfos);
        void Save(TenantEncryptionInfoCollection intuneAppEncryptionInfos, string filePath);
    }
}
