namespace AlroRex.ConfigApi.DTOs;

using System;
using System.Collections.Generic;
using AlroRex.Cloud.Api.Geo;
using AlroRex.Settings;

/// <summary>
/// API wire shape for the cloud configuration form. Fields map to
/// <see cref="CoreSettings"/> via <see cref="FromSettings"/> /
/// <see cref="ApplyTo"/>.
/// </summary>
public class CloudConfigDto
{
    /// <summary>
    /// True when CustomerId and both public keys are present.
    /// </summary>
    public bool IsConfigured => CustomerId.HasValue
        && !string.IsNullOrWhiteSpace(PublicKey1)
        && !string.IsNullOrWhiteSpace(PublicKey2);

    /// <summary>
    /// Null when the settings hold no customer id; then IsConfigured is false.
    /// </summary>
    public Guid? CustomerId { get; set; }
    public string PublicKey1 { get; set; }
    public string PublicKey2 { get; set; }
    public string ConnectionName { get; set; }
    /// <summary>
    /// Mapped to and from CoreSettings.MigrationEnabled.
    /// </summary>
    public bool MigrationStatus { get; set; }

    /// <summary>
    /// True when the cloud connection was automatically cleared.
    /// </summary>
    public bool AutoCleared { get; set; }

    /// <summary>
    /// Service URL endpoints keyed by the <see cref="GeoApiClientExtension.GeoApiServiceUrl"/> name.
    /// </summary>
    public IDictionary<string, string> RegionUrl { get; set; } = new Dictionary<string, string>();

    /// <summary>
    /// Service URLs that are read from and written to the settings.
    /// </summary>
    private static readonly GeoApiClientExtension.GeoApiServiceUrl[] PersistedServiceUrls =
        {
        GeoApiClientExtension.GeoApiServiceUrl.usersBaseUrl,
        GeoApiClientExtension.GeoApiServiceUrl.applicationsBaseUrl,
        GeoApiClientExtension.GeoApiServiceUrl.settingsBaseUrl,
        GeoApiClientExtension.GeoApiServiceUrl.storageStoreBaseUrl,
        GeoApiClientExtension.GeoApiServiceUrl.storageUploadBaseUrl,
        GeoApiClientExtension.GeoApiServiceUrl.migrationBaseUrl
        };

    /// <summary>
    /// Reads the URL for one service out of <see cref="RegionUrl"/>.
    /// Returns <c>false</c> when no non-blank value is present.
    /// </summary>
    public bool TryGetRegionUrl(GeoApiClientExtension.GeoApiServiceUrl baseUrlType, out string url)
    {
        // Cleared first, so the out value is null on every false return.
        url = null;
        // A null dictionary, a missing key, or a blank value all count as absent; keys are the
        // enum names from ToString.
        if (RegionUrl == null || !RegionUrl.TryGetValue(baseUrlType.ToString(), out var probed)
            || string.IsNullOrWhiteSpace(probed))
        {
            return false;
        }

        url = probed;
        return true;
    }

    /// <summary>
    /// Service keys from PersistedServiceUrls that the current
    /// RegionUrl dictionary doesn't supply.
    /// </summary>
    public IReadOnlyCollection<string> GetMissingRegionUrlNames()
    {
        // Checks only the six persisted services; an empty result means every one of them has a
        // non-blank URL.
        var missing = new List<string>();
        foreach (var serviceType in PersistedServiceUrls)
        {
            if (!TryGetRegionUrl(serviceType, out _))
            {
                missing.Add(serviceType.ToString());
            }
        }

        return missing;
    }

    /// <summary>
    /// Projects a <see cref="CoreSettings"/> snapshot to the API DTO,
    /// including the service URLs.
    /// </summary>
    /// <param name="settings">Settings snapshot.</param>
    public static CloudConfigDto FromSettings(CoreSettings settings)
    {
        // A null snapshot is rejected here instead of failing partway through the mapping.
        if (settings == null)
        {
            throw new ArgumentNullException(nameof(settings));
        }

        // Guid.Parse throws FormatException when a non-empty CustomerId is not a valid GUID.
        var dto = new CloudConfigDto
        {
            CustomerId = string.IsNullOrEmpty(settings.CustomerId)
                ? null
                : Guid.Parse(settings.CustomerId),
            PublicKey1 = settings.PublicKey1,
            PublicKey2 = settings.PublicKey2,
            ConnectionName = settings.ConnectionName,
            MigrationStatus = settings.MigrationEnabled,
            AutoCleared = settings.CloudConnectionAutoCleared,
            RegionUrl = new Dictionary<string, string>
            {
                { GeoApiClientExtension.GeoApiServiceUrl.usersBaseUrl.ToString(), settings.UsersApiBaseUrl },
                { GeoApiClientExtension.GeoApiServiceUrl.applicationsBaseUrl.ToString(), settings.CatalogApiBaseUrl },
                { GeoApiClientExtension.GeoApiServiceUrl.settingsBaseUrl.ToString(), settings.SettingsApiBaseUrl },
                { GeoApiClientExtension.GeoApiServiceUrl.storageStoreBaseUrl.ToString(), settings.StorageApiBaseUrl },
                { GeoApiClientExtension.GeoApiServiceUrl.storageUploadBaseUrl.ToString(), settings.StorageUploadApiBaseUrl },
                { GeoApiClientExtension.GeoApiServiceUrl.migrationBaseUrl.ToString(), settings.MigrationApiBaseUrl }
            }
        };

        // The region dictionary holds all six keys even when a settings URL is empty, so
        // GetMissingRegionUrlNames can still report those keys.
        return dto;
    }

    /// <summary>
    /// Applies the cloud-config fields onto an existing
    /// <see cref="CoreSettings"/>. Service URLs from <see cref="RegionUrl"/>
    /// are applied only when non-empty; missing values keep the existing
    /// settings value.
    /// </summary>
    /// <param name="settings">Target settings (mutated).</param>
    public void ApplyTo(CoreSettings settings)
    {
        if (settings == null)
        {
            throw new ArgumentNullException(nameof(settings));
        }

        // Null values are stored as empty strings, never as null, so clearing a field in the form
        // clears the setting.
        settings.CustomerId = CustomerId?.ToString() ?? string.Empty;
        settings.PublicKey1 = PublicKey1 ?? string.Empty;
        settings.PublicKey2 = PublicKey2 ?? string.Empty;
        settings.ConnectionName = ConnectionName ?? string.Empty;
        settings.MigrationEnabled = MigrationStatus;
        settings.CloudConnectionAutoCleared = AutoCleared;

        // URLs are applied only when at least one entry is present; an absent or empty map keeps
        // every stored URL.
        if (RegionUrl is { Count: > 0 })
        {
            // Inside this call each blank or missing entry keeps its current setting, so partial
            // maps update only the URLs they supply.
            ApplyRegionUrlsTo(settings);
        }
    }

    /// <summary>
    /// Applies only the service-endpoint URLs from <see cref="RegionUrl"/>.
    /// </summary>
    public void ApplyRegionUrlsTo(CoreSettings settings)
    {
        // Callable on its own to change endpoints without touching the identity fields.
        if (settings == null)
        {
            throw new ArgumentNullException(nameof(settings));
        }

        // The applicationsBaseUrl key is written to CatalogApiBaseUrl, unlike the other keys whose
        // setting names match.
        if (TryGetRegionUrl(GeoApiClientExtension.GeoApiServiceUrl.applicationsBaseUrl, out var catalog))
        {
            settings.CatalogApiBaseUrl = catalog;
        }

        if (TryGetRegionUrl(GeoApiClientExtension.GeoApiServiceUrl.settingsBaseUrl, out var settingsUrl))
        {
            settings.SettingsApiBaseUrl = settingsUrl;
        }

        if (TryGetRegionUrl(GeoApiClientExtension.GeoApiServiceUrl.storageStoreBaseUrl, out var storageStore))
        {
            settings.StorageApiBaseUrl = storageStore;
        }

        if (TryGetRegionUrl(GeoApiClientExtension.GeoApiServiceUrl.storageUploadBaseUrl, out var storageUpload))
        {
            settings.StorageUploadApiBaseUrl = storageUpload;
        }

        if (TryGetRegionUrl(GeoApiClientExtension.GeoApiServiceUrl.usersBaseUrl, out var users))
        {
            settings.UsersApiBaseUrl = users;
        }

        if (TryGetRegionUrl(GeoApiClientExtension.GeoApiServiceUrl.migrationBaseUrl, out var migration))
        {
            settings.MigrationApiBaseUrl = migration;
        }
    }
}
