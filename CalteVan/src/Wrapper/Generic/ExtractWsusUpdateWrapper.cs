/*
 * Presents a WSUS update as an extractable, selectable row keyed by its update ID. It carries
 * title, vendor, classification, content and status fields, plus a selection flag held only by the
 * wrapper.
 */
using TordeNia;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper.Generic;

public class ExtractWsusUpdateWrapper : ModelWrapper<ExtractWsusUpdate>, IExtractable, ISelectable
{
    private bool _isSelected;

    public ExtractWsusUpdateWrapper(ExtractWsusUpdate model) : base(model)
    {
    }

    public string Classification
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string HasContent
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    /// <summary>
    /// A read-only alias of UpdateId, so changing UpdateId changes the selection identity.
    /// </summary>
    public string Id => UpdateId;

    public bool IsSelected
    {
        get => _isSelected;
        set => SetProperty(ref _isSelected, value);
    }

    public string Status
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string Title
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string UpdateId
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string Vendor
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    /// <summary>
    /// Returns an empty string instead of null when Title is null, so callers never get null
    /// despite the nullable return type.
    /// </summary>
    public override string? ToString() => Title ?? string.Empty;
}
