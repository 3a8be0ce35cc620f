/*
 * Supplies one fixed API version string for each of seven service areas; every property is
 * getter-only and set to "1.0", so callers always read that value.
 */
namespace AlroRex.Services.Configuration;

public class ApiVersionOptions : IApiVersionOptions
{
    public string UsersApiVersion { get; } = "1.0";
    public string CatalogApiVersion { get; } = "1.0";
    public string GeoApiVersion { get; } = "1.0";
    public string SettingsApiVersion { get; } = "1.0";
    public string StorageApiVersion { get; } = "1.0";
    public string StorageUploadApiVersion { get; } = "1.0";
    public string MigrationApiVersion { get; } = "1.0";
}
