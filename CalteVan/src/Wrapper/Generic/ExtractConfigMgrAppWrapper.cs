/*
 * Presents a ConfigMgr application as an extractable, selectable row. Its fields are stored
 * through the base class's value accessors, and the selection flag is kept in the wrapper alone.
 */
using TordeNia;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper.Generic;

public class ExtractConfigMgrAppWrapper : ModelWrapper<ExtractConfigMgrApp>, IExtractable, ISelectable
{
    private bool _isSelected;

    public ExtractConfigMgrAppWrapper(ExtractConfigMgrApp model) : base(model)
    {
    }

    public string AppName
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    /// <summary>
    /// Typed as string rather than bool, so any check on it is a text comparison.
    /// </summary>
    public string HasSourceContent
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    /// <summary>
    /// Selection identity is the model name, so two rows with the same model name share an Id.
    /// </summary>
    public string Id => ModelName;

    public bool IsSelected
    {
        get => _isSelected;
        set => SetProperty(ref _isSelected, value);
    }

    public string ModelName
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string Publisher
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string Status
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string Version
    {
        get => GetValue<string>();
        set => SetValue(value);
    }
}
