using CalteVan.UIResources;

namespace CalteVan.ViewModel.Settings;

/// <summary>
/// One row of a settings conflict. The three texts are fixed; only the KeepMine choice changes.
/// </summary>
public class SettingsConflictItem : BindableBase
{
    /// <summary>
    /// <param name="settingName">Setting display name (already sanitized by caller).</param>
    /// <param name="myValue">This session's value (already sanitized by caller).</param>
    /// <param name="theirValue">The service's value (already sanitized by caller).</param>
    /// </summary>
    public SettingsConflictItem(string settingName, string myValue, string theirValue)
    {
        SettingName = settingName;
        MyValue = myValue;
        TheirValue = theirValue;
    }

    public string SettingName { get; }
    public string MyValue { get; }
    public string TheirValue { get; }

    /// <summary>
    /// Defaults to keeping this session's value.
    /// </summary>
    private bool _keepMine = true;

    public bool KeepMine
    {
        get => _keepMine;
        set
        {
            // Skipping equal values avoids redundant change notifications.
            if (_keepMine == value)
            {
                return;
            }

            _keepMine = value;
            RaisePropertyChanged(nameof(KeepMine));
        }
    }
}
