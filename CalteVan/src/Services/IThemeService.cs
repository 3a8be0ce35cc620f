/*
 * Lists the selectable application themes and declares a service exposing the current theme, a
 * lookup from theme to resource URI, setting or toggling the theme, and an initialization step.
 */
namespace CalteVan.Services;

public enum AppTheme
{
    Light,
    Dark,
    HotDogStand,
    // Coding themes
    SolarizedDark,
    Dracula,
    Nord,
    Monokai,
    OneDark,
    // Visual themes
    CyberPunk,
    Matrix,
    HighContrast,
    Retro,
    MidnightBlue,
    Ocean,
    OLEDBlack,
    // UI Style themes
    MaterialDesign,
    FlatDesign,
    Glassmorphism,
    Neumorphism,
    Theme41,
    Homesick,
    Magic,

    Windows31,
    LightHA,
    DarkHA
}

public interface IThemeService
{
    AppTheme CurrentTheme { get; }
    string GetThemeUri(AppTheme theme);
      void SetTheme(AppTheme theme);
    void ToggleTheme();
    void Initialize();
}
