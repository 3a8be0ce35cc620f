/*
 * Declares loading and saving of a TenantEncryptionInfoCollection, each either with an explicit
 * file path or without one.
 */
using TordeNia.Intune;

namespace CyraTia
{
    public interface ITenantEncryptionInfoCollectionRepository
    {
        TenantEncryptionInfoCollection Load(string filePath);
        TenantEncryptionInfoCollection Load();
        void Save(TenantEncryptionInfoCollection intuneAppEncryptionInfos, string filePath);
        void Save(TenantEncryptionInfoCollection intuneAppEncryptionInfos);
    }
}
