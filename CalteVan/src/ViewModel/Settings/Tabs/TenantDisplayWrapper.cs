using AlroRex.Repositories.Interfaces;
using AlroRex.Settings;
using TordeNia.Intune;
using System;
using System.ComponentModel;
using System.Windows;

namespace CalteVan.ViewModel.Settings.Tabs;

/// <summary>
/// Wrapper for displaying Tenant objects in the tenant selection dialog with validation status.
/// Implements INotifyPropertyChanged to support reactive updates when tenant properties change.
/// </summary>
public class TenantDisplayWrapper : INotifyPropertyChanged
{
    /// <summary>
    /// Initializes a new instance of the TenantDisplayWrapper class.
    /// </summary>
    /// <param name="tenant">The tenant to wrap.</param>
    public TenantDisplayWrapper(Tenant tenant)
    {
        // Stored as given. Id and FriendlyName read through the tenant on every get, so later
        // edits to it appear once RefreshDisplay is called.
        Tenant = tenant;
    }

    /// <summary>
    /// Occurs when a property value changes.
    /// </summary>
    public event PropertyChangedEventHandler? PropertyChanged;

    /// <summary>
    /// Gets the underlying tenant.
    /// </summary>
    public Tenant Tenant { get; }

    /// <summary>
    /// Gets the tenant's unique identifier.
    /// </summary>
    public Guid Id => Tenant.Id;

    /// <summary>
    /// Gets the tenant's friendly name with fallback to empty string if null.
    /// </summary>
    public string FriendlyName => Tenant.AuthenticationSettings?.FriendlyName ?? string.Empty;

    /// <summary>
    /// Manually triggers PropertyChanged to update the display.
    /// Useful when the underlying tenant data changes outside of normal property setters.
    /// </summary>
    public void RefreshDisplay()
    {
        // Only FriendlyName is raised, because Tenant is get-only. Bindings re-read the fallback,
        // so a null AuthenticationSettings shows as an empty name.
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(FriendlyName)));
    }
}
