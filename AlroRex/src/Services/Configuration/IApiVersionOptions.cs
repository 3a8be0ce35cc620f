/*
 * Read-only version strings, one per remote API area, read through properties; the interface
 * declares no setters.
 */
namespace AlroRex.Services.Configuration
{
    public interface IApiVersionOptions
    {
        string UsersApiVersion { get; }
        string CatalogApiVersion { get; }
        string GeoApiVersion { get; }
        string SettingsApiVersion { get; }
        string StorageApiVersion { get; }
        string StorageUploadApiVersion { get; }
        string MigrationApiVersion { get; }
    }
}
