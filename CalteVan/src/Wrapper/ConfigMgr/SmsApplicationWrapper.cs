/*
 * Presents a ConfigMgr application as a selectable, bindable row. Its model name doubles as the
 * selection ID, and its release date is converted between a stored DateTime and display text.
 */
using TordeNia.ConfigMgr;
using CalteVan.Wrapper.Interfaces;
using System;

namespace CalteVan.Wrapper.ConfigMgr;

public class SmsApplicationWrapper : ModelWrapper<SmsApplicationDTO>, ISelectable
{
    private bool _isSelected;

    public SmsApplicationWrapper(SmsApplicationDTO model) : base(model)
    {
    }

    public string Id => ModelName;

    public bool IsSelected
    {
        get => _isSelected;
        set => SetProperty(ref _isSelected, value);
    }

    /// <summary>
    /// Publisher and Title pass an explicit name ("Vendor", "Name") to GetValue and SetValue,
    /// unlike the other properties here.
    /// </summary>
    public string Publisher
    {
        get => GetValue<string>("Vendor");
        set => SetValue(value, "Vendor");
    }

    public string Title
    {
        get => GetValue<string>("Name");
        set => SetValue(value, "Name");
    }

    public string Version
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public string ReleaseDate
    {
        // DateTime.MinValue means no date and reads as an empty string; any other value shows as
        // yyyy-MM-dd with the time dropped. The setter parses with DateTime.TryParse, so empty or
        // unparseable text stores MinValue and reads back empty.
        get => GetValue<DateTime>() == DateTime.MinValue
            ? string.Empty
            : GetValue<DateTime>().ToString("yyyy-MM-dd");
        set => SetValue(DateTime.TryParse(value, out DateTime result)
            ? result
            : DateTime.MinValue);
    }

    public string ModelName
    {
        get => GetValue<string>();
        set => SetValue(value);
    }

    public int Dependencies
    {
        get => GetValue<int>();
        set => SetValue(value);
    }

    public int DependentDeploymentTypes
    {
        get => GetValue<int>();
        set => SetValue(value);
    }

    public int DependentTaskSequences
    {
        get => GetValue<int>();
        set => SetValue(value);
    }

    public int Deployments
    {
        get => GetValue<int>();
        set => SetValue(value);
    }
}
