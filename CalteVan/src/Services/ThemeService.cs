using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using AlroRex.Events;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace CalteVan.Services
{
    /// <summary>
    /// Event arguments for theme change notifications.
    /// </summary>
    public class ThemeChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Gets the previous theme.
        /// </summary>
        public AppTheme OldTheme { get; }

        /// <summary>
        /// Gets the new theme.
        /// </summary>
        public AppTheme NewTheme { get; }

        /// <summary>
        /// Carries both themes so subscribers can undo resources tied to the outgoing theme.
        /// </summary>
        public ThemeChangedEventArgs(AppTheme oldTheme, AppTheme newTheme)
        {
            OldTheme = oldTheme;
            NewTheme = newTheme;
        }
    }

    /// <summary>
    /// Theme service for managing app visual themes using ResourceDictionary merging.
    /// </summary>
    public class ThemeService : IThemeService
    {
        /// <summary>
        /// Light is the fallback for a missing, unparseable or unreadable saved preference.
        /// </summary>
        private const AppTheme _defaultTheme = AppTheme.Light;
        private AppTheme _currentTheme;
        private readonly IViewPreferenceService _viewPreferenceService;
        private readonly IEventAggregator _eventAggregator;
        private readonly VelverenLogger? _logger;
        private bool _isInitialized;
        // Theme URIs using pack URI for external dictionary
        private const string LIGHT_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/LightTheme.xaml";
        private const string DARK_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/DarkTheme.xaml";
        private const string HOTDOGSTAND_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/HotDogStandTheme.xaml";
        private const string SOLARIZED_DARK_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/SolarizedDarkTheme.xaml";
        private const string DRACULA_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/DraculaTheme.xaml";
        private const string NORD_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/NordTheme.xaml";
        private const string MONOKAI_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/MonokaiTheme.xaml";
        private const string ONEDARK_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/OneDarkTheme.xaml";
        private const string CYBERPUNK_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/CyberPunkTheme.xaml";
        private const string MATRIX_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/MatrixTheme.xaml";
        private const string HIGHCONTRAST_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/HighContrastTheme.xaml";
        private const string RETRO_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/RetroTheme.xaml";
        private const string MIDNIGHTBLUE_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/MidnightBlueTheme.xaml";
        private const string OCEAN_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/OceanTheme.xaml";
        private const string OLEDBLACK_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/OLEDBlackTheme.xaml";
        private const string MATERIALDESIGN_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/MaterialDesignTheme.xaml";
        private const string FLATDESIGN_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/FlatDesignTheme.xaml";
        private const string GLASSMORPHISM_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/GlassmorphismTheme.xaml";
        private const string NEUMORPHISM_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/NeumorphismTheme.xaml";
        /// <summary>
        /// Theme41 does not end in "Theme.xaml", so IsThemeDictionary lists it separately; any new
        /// file named the same way needs the same treatment.
        /// </summary>
        private const string THEME_41_URI = "pack://application:,,,/RallaTix-UI;component/Themes/Theme41.xaml";
        private const string HOMESICK_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/HomesickTheme.xaml";
        private const string MAGIC_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/MagicTheme.xaml";
        private const string WINDOWS31_THEME_URI = "pack://application:,,,/RallaTix-UI;component/Themes/Windows31Theme.xaml";

        /// <summary>
        /// Icon dictionaries to reload when the theme changes, so that the icons resolve their
        /// colours against the newly applied theme without an application restart.
        /// </summary>
        private static readonly Uri[] IconDictionaryUris =
        {
            new Uri("/RallaTix-UI;component/Resources/Icons.xaml", UriKind.Relative),
            new Uri("/RallaTix-UI;component/Styles/IconStyles.xaml", UriKind.Relative),
        };

        /// <summary>
        /// The reloaded copies of <see cref="IconDictionaryUris"/> installed in the application
        /// merged dictionaries by the last theme change; they are replaced on the next one.
        /// </summary>
        private readonly List<ResourceDictionary> _refreshedIcons = new List<ResourceDictionary>();

        /// <summary>
        /// Nothing is null-checked here; a null event aggregator only skips publishing, but a null
        /// preference service falls back to Light on load and throws on save.
        /// </summary>
        public ThemeService(IViewPreferenceService viewPreferenceService, IEventAggregator eventAggregator, ILoggerFactory? loggerFactory = null)
        {
            _viewPreferenceService = viewPreferenceService;
            _eventAggregator = eventAggregator;
            _logger = loggerFactory?.CreateInstance(nameof(ThemeService));
        }

        /// <summary>
        /// Gets the currently active theme.
        /// </summary>
        public AppTheme CurrentTheme
        {
            get => _currentTheme;
            private set
            {
                // Setting the same theme again publishes no event.
                if (_currentTheme != value)
                {
                    var oldTheme = _currentTheme;
                    _currentTheme = value;
                    
                    // Publish theme changed event
                    _eventAggregator?.Publish(new ThemeChangedEventArgs(oldTheme, value));
                }
            }
        }

        /// <summary>
        /// Initializes the theme service and loads the saved theme preference.
        /// </summary>
        public void Initialize()
        {
            // Only the first call loads the saved theme; later calls are ignored even if the
            // preference has changed since.
            if (_isInitialized)
                return;

            _isInitialized = true;

            var savedTheme = LoadThemePreference();
            SetTheme(savedTheme);
        }

        /// <summary>
        /// Sets the active theme by replacing theme-specific resource dictionaries.
        /// </summary>
        /// <param name="theme">The theme to activate.</param>
        public void SetTheme(AppTheme theme)
        {
            if (Application.Current == null)
            {
                // Without an application there are no resources to swap, so the field is set
                // directly and no event is raised or preference saved.
                _currentTheme = theme;
                return;
            }

            var themeUri = GetThemeUri(theme);

            // Load the new theme dictionary first so a failure below leaves the current theme intact.
            ResourceDictionary? themeDictionary;
            try
            {
                themeDictionary = LoadThemeDictionary(themeUri);
            }
            catch (Exception ex)
            {
                _logger?.LogWarning($"Theme {theme} could not be loaded from {themeUri}. Keeping the current theme {_currentTheme}.");
                _logger?.LogException($"Error loading {theme} theme", ex);
                return;
            }

            try
            {
                // Remove all existing theme dictionaries.
                RemoveThemeDictionariesRecursive(Application.Current.Resources.MergedDictionaries);

                // Insert new theme at the beginning.
                Application.Current.Resources.MergedDictionaries.Insert(0, themeDictionary);

                // Replace the icon dictionaries with fresh instances so the icons resolve
                // against this theme's colours.
                RefreshIconDictionary();

                // Persist and broadcast only once every resource swap has succeeded. A failure is
                // logged rather than rethrown.
                CurrentTheme = theme;
                // The save runs after the event, so a failed save is logged but subscribers have
                // already seen the change.
                SaveThemePreference(theme);
            }
            catch (Exception ex)
            {
                _logger?.LogException($"Error applying {theme} theme", ex);
            }
        }

        /// <summary>
        /// Reloads the icon dictionaries and installs the fresh instances in place of the
        /// copies a previous theme change produced.
        /// </summary>
        private void RefreshIconDictionary()
        {
            var mergedDictionaries = Application.Current.Resources.MergedDictionaries;
            try
            {
                var refreshedIcons = new List<ResourceDictionary>(IconDictionaryUris.Length);
                foreach (var iconDictionaryUri in IconDictionaryUris)
                {
                    // LoadComponent gives a new instance each time, which is why icons pick up the
                    // new theme colours; a result that is not a ResourceDictionary is skipped with
                    // a warning.
                    if (Application.LoadComponent(iconDictionaryUri) is ResourceDictionary icons)
                    {
                        refreshedIcons.Add(icons);
                    }
                    else
                    {
                        // The icons stay on the colours of the outgoing theme until restart.
                        _logger?.LogWarning(
                            $"Icons could not be reloaded from {iconDictionaryUri}. " +
                            $"They will keep the colours of the previous theme until the application is restarted.");
                    }
                }

                // If no dictionary reloaded, the earlier copies stay installed rather than leaving
                // the icons without resources.
                if (refreshedIcons.Count == 0)
                {
                    // Nothing to install; leave the current icon dictionaries untouched.
                    return;
                }

                // Remove the copies installed during a previous theme change.
                foreach (var stale in _refreshedIcons)
                {
                    // Only copies this service installed are removed; the original icon
                    // dictionaries merged at startup stay in place.
                    mergedDictionaries.Remove(stale);
                }
                _refreshedIcons.Clear();

                foreach (var icons in refreshedIcons)
                {
                    _refreshedIcons.Add(icons);
                    // The icons are appended after the theme dictionary at index 0, so their keys
                    // take precedence in lookups.
                    mergedDictionaries.Add(icons);
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("Error refreshing the icon dictionaries after a theme change", ex);
            }
        }

        /// <summary>
        /// Loads a theme resource dictionary from its absolute pack URI.
        /// </summary>
        protected virtual ResourceDictionary LoadThemeDictionary(string themeUri)
        {
            var dictionary = new ResourceDictionary
            {
                Source = new Uri(themeUri, UriKind.Absolute)
            };
            // Materialise the dictionary while the caller can catch the failure.
            _ = dictionary.Count;
            return dictionary;
        }

        /// <summary>
        /// Cycles to the next theme.
        /// </summary>
        public void ToggleTheme()
        {
            // Each theme leads to the next and Windows31 wraps back to Light; a value not listed
            // also restarts at Light. A new theme must be added here and in GetThemeUri.
            var newTheme = CurrentTheme switch
            {
                AppTheme.Light => AppTheme.Dark,
                AppTheme.Dark => AppTheme.HotDogStand,
                AppTheme.HotDogStand => AppTheme.SolarizedDark,
                AppTheme.SolarizedDark => AppTheme.Dracula,
                AppTheme.Dracula => AppTheme.Nord,
                AppTheme.Nord => AppTheme.Monokai,
                AppTheme.Monokai => AppTheme.OneDark,
                AppTheme.OneDark => AppTheme.CyberPunk,
                AppTheme.CyberPunk => AppTheme.Matrix,
                AppTheme.Matrix => AppTheme.HighContrast,
                AppTheme.HighContrast => AppTheme.Retro,
                AppTheme.Retro => AppTheme.MidnightBlue,
                AppTheme.MidnightBlue => AppTheme.Ocean,
                AppTheme.Ocean => AppTheme.OLEDBlack,
                AppTheme.OLEDBlack => AppTheme.MaterialDesign,
                AppTheme.MaterialDesign => AppTheme.FlatDesign,
                AppTheme.FlatDesign => AppTheme.Glassmorphism,
                AppTheme.Glassmorphism => AppTheme.Neumorphism,
                AppTheme.Neumorphism => AppTheme.Theme41,
                AppTheme.Theme41 => AppTheme.Homesick,
                AppTheme.Homesick => AppTheme.Magic,
                AppTheme.Magic => AppTheme.Windows31,
                AppTheme.Windows31 => AppTheme.Light,
                _ => AppTheme.Light
            };

            SetTheme(newTheme);
        }

        /// <summary>
        /// Gets the URI for a theme.
        /// </summary>
        public string GetThemeUri(AppTheme theme) => theme switch
        {
            AppTheme.Light => LIGHT_THEME_URI,
            AppTheme.Dark => DARK_THEME_URI,
            AppTheme.HotDogStand => HOTDOGSTAND_THEME_URI,
            AppTheme.SolarizedDark => SOLARIZED_DARK_THEME_URI,
            AppTheme.Dracula => DRACULA_THEME_URI,
            AppTheme.Nord => NORD_THEME_URI,
            AppTheme.Monokai => MONOKAI_THEME_URI,
            AppTheme.OneDark => ONEDARK_THEME_URI,
            AppTheme.CyberPunk => CYBERPUNK_THEME_URI,
            AppTheme.Matrix => MATRIX_THEME_URI,
            AppTheme.HighContrast => HIGHCONTRAST_THEME_URI,
            AppTheme.Retro => RETRO_THEME_URI,
            AppTheme.MidnightBlue => MIDNIGHTBLUE_THEME_URI,
            AppTheme.Ocean => OCEAN_THEME_URI,
            AppTheme.OLEDBlack => OLEDBLACK_THEME_URI,
            AppTheme.MaterialDesign => MATERIALDESIGN_THEME_URI,
            AppTheme.FlatDesign => FLATDESIGN_THEME_URI,
            AppTheme.Glassmorphism => GLASSMORPHISM_THEME_URI,
            AppTheme.Neumorphism => NEUMORPHISM_THEME_URI,
            AppTheme.Theme41 => THEME_41_URI,
            AppTheme.Homesick => HOMESICK_THEME_URI,
            AppTheme.Magic => MAGIC_THEME_URI,
            AppTheme.Windows31 => WINDOWS31_THEME_URI,
            _ => LIGHT_THEME_URI
        };

        /// <summary>
        /// Recursively removes theme resource dictionaries.
        /// </summary>
        private void RemoveThemeDictionariesRecursive(IList<ResourceDictionary> dictionaries)
        {
            // Nested merged dictionaries are cleaned first, then this level, so a theme nested
            // anywhere in the tree is removed.
            if (dictionaries == null)
                return;

            // First, process nested dictionaries
            foreach (var dict in dictionaries)
            {
                if (dict.MergedDictionaries.Count > 0)
                {
                    RemoveThemeDictionariesRecursive(dict.MergedDictionaries);
                }
            }

            // Then remove theme dictionaries at this level (iterate backwards to safely remove)
            for (int i = dictionaries.Count - 1; i >= 0; i--)
            {
                var dict = dictionaries[i];
                if (IsThemeDictionary(dict))
                {
                    // Removing from the end keeps earlier indexes valid.
                    dictionaries.RemoveAt(i);
                }
            }
        }

        /// <summary>
        /// Checks if a resource dictionary is a theme dictionary.
        /// </summary>
        private bool IsThemeDictionary(ResourceDictionary? dict)
        {
            if (dict?.Source == null)
                return false;

            // The check uses only the Source text, so a dictionary without a Source is never
            // treated as a theme.
            var source = dict.Source.ToString();
            
            // Skip BaseTheme.xaml - it must always be loaded as the foundation
            if (source.EndsWith("BaseTheme.xaml", StringComparison.OrdinalIgnoreCase))
                return false;
            
            // Matching needs both a "/Themes/" path and a theme file name, so other dictionaries
            // ending in Theme.xaml outside that folder are kept.
            return source.Contains("/Themes/") && 
                   (source.EndsWith("Theme.xaml", StringComparison.OrdinalIgnoreCase) ||
                    source.EndsWith("Theme41.xaml", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Loads the theme preference from the view preferences.
        /// </summary>
        private AppTheme LoadThemePreference()
        {
            try
            {
                var savedThemeString = _viewPreferenceService.ThemePreference;
                // Parsing ignores case, so "dark" and "Dark" both give Dark; an unknown name gives
                // Light.
                return Enum.TryParse<AppTheme>(savedThemeString, ignoreCase: true, out var theme)
                    ? theme
                    : _defaultTheme;
            }
            catch (Exception)
            {
                return _defaultTheme;
            }
        }

        /// <summary>
        /// Saves the theme preference to the view preferences.
        /// </summary>
        private void SaveThemePreference(AppTheme theme)
        {
            _viewPreferenceService.ThemePreference = theme.ToString();
        }
    }
}
