/*
 * Wraps distribution point info as a selectable row keyed by its NAL path, with two independent
 * selection flags that the model does not hold.
 */
using TordeNia.ConfigMgr;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper.ConfigMgr;

public class SmsSystemResourceWrapper(DistributionPointInfo model) : ModelWrapper<DistributionPointInfo>(model), ISelectable
{
    private bool _isRowSelected;
    private bool _isSelected;

    /// <summary>
    /// Id reads NALPath and writes through the same slot, so setting Id changes NALPath.
    /// </summary>
    public string Id
    {
        get => NALPath;
        set => SetValue(value, nameof(NALPath));
    }

    /// <summary>
    /// Kept separate from IsSelected; setting one never changes the other.
    /// </summary>
    public bool IsRowSelected
    {
        get => _isRowSelected;
        set => SetProperty(ref _isRowSelected, value);
    }

    public bool IsSelected
    {
        get => _isSelected;
        set => SetProperty(ref _isSelected, value);
    }

    public string NALPath
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string ServerName
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string SiteCode
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public bool SslEnabled
    {
        get => GetValue<bool>();
        set => SetValue(value);
    }
}
