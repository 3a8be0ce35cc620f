using TordeNia;
using System;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Manages the lifecycle (create / duplicate / delete / toggle) of named
/// <see cref="ProductConfiguration"/> records attached to a catalog <see cref="Product"/>.
/// </summary>
/// <remarks>
/// Pure model mutations—no DTO, no UI types, no cloning of the source product. Callers
/// (controllers, UI) own DTO mapping and publishing the settings-changed signal
/// (e.g. <c>IUiClientService.SetSettingsChanged()</c>).
/// </remarks>
public interface IProductConfigurationService
{
    /// <summary>
    /// Creates a new configuration, enabled by default. The new config has no product
    /// selection options and no rules — selective options track the parent
    /// <see cref="Product"/>'s <see cref="RightClickOptions"/><b>live</b> (see
    /// <see cref="TordeNia.ProductConfiguration.SelectiveOptions"/> /
    /// <c>RuleBuilderPage</c>'s Tree Filters projection), so any user edit to the parent
    /// <see cref="Product"/> shows through without copying data and without risk of drift.
    /// Tree Filters (and any future rule-driven surface) layer config-specific rules on
    /// top via <see cref="TordeNia.ProductConfiguration.Rules"/>.
    /// </summary>
    ProductConfiguration CreateConfiguration(Product product, string name);

    /// <summary>
    /// Creates a new configuration on <paramref name="product"/> whose product selection
    /// options are taken from the supplied <see cref="TordeNia.RightClickOptions"/>.
    /// </summary>
    ProductConfiguration DuplicateConfiguration(Product product, RightClickOptions source, string name);

    /// <summary>
    /// Duplicates an existing configuration's <see cref="TordeNia.RightClickOptions"/>
    /// into a new configuration on <paramref name="product"/>. The new configuration's
    /// product selection options are inherited from the source's effective option set
    /// (<see cref="TordeNia.ProductConfiguration.SelectiveOptions"/>) and its rule
    /// list from <see cref="TordeNia.ProductConfiguration.Rules"/>, so the new
    /// config matches the user's view of the source exactly (whether the source was
    /// activated, folder-configured, or tracking its parent product).
    /// </summary>
    ProductConfiguration DuplicateConfiguration(Product product, ProductConfiguration source, string name);

    /// <summary>
    /// Case-insensitive name-uniqueness guard across all configs on <paramref name="product"/>.
    /// </summary>
    bool IsNameTaken(Product product, string name);

    /// <summary>
    /// Finds the configuration by ID and removes it.
    /// </summary>
    /// <returns>True if found and removed; false otherwise.</returns>
    bool DeleteConfiguration(Product product, Guid configId);

    /// <summary>
    /// Finds the configuration by ID and sets its enabled state.
    /// </summary>
    void SetEnabled(Product product, Guid configId, bool enabled);
}
