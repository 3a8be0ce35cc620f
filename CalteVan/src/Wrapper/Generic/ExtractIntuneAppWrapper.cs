/*
 * Presents an Intune app as an extractable, selectable row whose Id is its app ID. It carries the
 * encryption key, initialization vector and status as plain strings, alongside a selection flag
 * held only by the wrapper.
 */
using TordeNia;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper.Generic;

public class ExtractIntuneAppWrapper : ModelWrapper<ExtractIntuneApp>, IExtractable, ISelectable
{
    private bool _isSelected;

    public ExtractIntuneAppWrapper(ExtractIntuneApp model) : base(model)
    {
    }

    public string AppId
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string AppName
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    /// <summary>
    /// The key, the vector and HasEncryptionInfo are all strings, and nothing here checks or
    /// converts them.
    /// </summary>
    public string EncryptionKey
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string HasEncryptionInfo
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    /// <summary>
    /// A read-only alias of AppId, so changing AppId changes the selection identity.
    /// </summary>
    public string Id => AppId;

    public string InitializationVector
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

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
}
