/*
 * Turns language codes into display labels and wraps each code as a selectable filter option.
 * GetDisplayName trims the code and tries, in order, a fixed case-insensitive table, a special
 * case for "mui", and the .NET culture database; any label it finds is formatted as "Name [code]".
 * LanguageFilterOption computes its label once at construction and raises SelectionChanged only
 * when IsSelected really changes. Subscribers therefore react to real toggles without parsing
 * PropertyChanged names.
 */
namespace CalteVan.ViewModel
{
    using CalteVan.UIResources;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Globalization;
    using System.Windows;

    internal static class LanguageDisplayNameProvider
    {
        /// <summary>
        /// Keys compare case-insensitively, so "EN-us" finds the "en-US" entry. This table is
        /// checked before CultureInfo, so its names win for every code it lists.
        /// </summary>
        private static readonly Dictionary<string, string> FirefoxLanguageNames = new(StringComparer.OrdinalIgnoreCase)
        {
            { "ach", "Acholi" },
            { "af", "Afrikaans" },
            { "an", "Aragonés" },
            { "ar", "العربية" },
            { "ast", "Asturianu" },
            { "az", "Azərbaycanca" },
            { "be", "Беларуская" },
            { "bg", "Български" },
            { "bn", "বাংলা" },
            { "bo", "བོད་སྐད" },
            { "br", "Brezhoneg" },
            { "brx", "बड़ो" },
            { "bs", "Bosanski" },
            { "ca", "Català" },
            { "ca-valencia", "Català (Valencià)" },
            { "cak", "Kaqchikel" },
            { "cs", "Čeština" },
            { "cy", "Cymraeg" },
            { "da", "Dansk" },
            { "de", "Deutsch" },
            { "dsb", "Dolnoserbšćina" },
            { "el", "Ελληνικά" },
            { "en-CA", "English (CA)" },
            { "en-GB", "English (GB)" },
            { "en-US", "English (US)" },
            { "eo", "Esperanto" },
            { "es-AR", "Español (AR)" },
            { "es-CL", "Español (CL)" },
            { "es-ES", "Español (ES)" },
            { "es-MX", "Español (MX)" },
            { "et", "Eesti" },
            { "eu", "Euskara" },
            { "fa", "فارسی" },
            { "ff", "Pulaar" },
            { "fi", "Suomi" },
            { "fr", "Français" },
            { "fur", "Furlan" },
            { "fy-NL", "Frysk" },
            { "ga-IE", "Gaeilge" },
            { "gd", "Gàidhlig" },
            { "gl", "Galego" },
            { "gn", "Guarani" },
            { "gu-IN", "ગુજરાતી" },
            { "he", "עברית" },
            { "hi-IN", "हिन्दी" },
            { "hr", "Hrvatski" },
            { "hsb", "Hornjoserbšćina" },
            { "hu", "Magyar" },
            { "hy-AM", "հայերեն" },
            { "ia", "Interlingua" },
            { "id", "Indonesia" },
            { "is", "Islenska" },
            { "it", "Italiano" },
            { "ja", "日本語" },
            { "ja-JP-mac", "日本語" },
            { "ka", "ქართული" },
            { "kab", "Taqbaylit" },
            { "kk", "қазақ тілі" },
            { "km", "ខ្មែរ" },
            { "kn", "ಕನ್ನಡ" },
            { "ko", "한국어" },
            { "lij", "Ligure" },
            { "lo", "ລາວ" },
            { "lt", "Lietuvių" },
            { "ltg", "Latgalīšu" },
            { "lv", "Latviešu" },
            { "mk", "македонски" },
            { "ml", "മലയാളം" },
            { "mr", "मराठी" },
            { "ms", "Melayu" },
            { "my", "မြန်မာ" },
            { "nb-NO", "Norsk Bokmål" },
            { "ne-NP", "नेपाली" },
            { "nl", "Nederlands" },
            { "nn-NO", "Nynorsk" },
            { "oc", "Occitan" },
            { "or", "ଓଡ଼ିଆ" },
            { "pa-IN", "ਪੰਜਾਬੀ" },
            { "pl", "Polski" },
            { "pt-BR", "Português (BR)" },
            { "pt-PT", "Português (PT)" },
            { "rm", "Rumantsch" },
            { "ro", "Română" },
            { "ru", "Русский" },
            { "sat", string.Empty },
            { "sc", "Sardu" },
            { "sco", "Scots" },
            { "si", "සිංහල" },
            { "sk", "Slovenčina" },
            { "sl", "Slovenščina" },
            { "son", "Soŋay" },
            { "sq", "Shqip" },
            { "sr", "Српски" },
            { "sv-SE", "Svenska" },
            { "szl", "Ślōnsko" },
            { "ta", "தமிழ்" },
            { "te", "తెలుగు" },
            { "tg", "Тоҷикӣ" },
            { "th", "ไทย" },
            { "tl", "Tagalog" },
            { "tr", "Türkçe" },
            { "trs", "Triqui" },
            { "uk", "Українська" },
            { "ur", "اردو" },
            { "uz", "O‘zbek" },
            { "vi", "Tiếng Việt" },
            { "wo", "Wolof" },
            { "xh", "IsiXhosa" },
            { "zh-CN", "简体中文" },
            { "zh-TW", "正體中文" }
        };

        public static string GetDisplayName(string language)
        {
            // Null, empty or whitespace-only input yields an empty label rather than a bracketed
            // blank such as " []".
            if (string.IsNullOrWhiteSpace(language))
            {
                return string.Empty;
            }

            // The lookup and the brackets both use the trimmed code, so " de " becomes "Deutsch
            // [de]".
            var normalizedLanguage = language.Trim();
            if (FirefoxLanguageNames.TryGetValue(normalizedLanguage, out var firefoxName))
            {
                return FormatDisplayName(firefoxName, normalizedLanguage);
            }

            // "mui" is not in the table, so it is handled here before CultureInfo and gets the
            // fixed label "Multilingual [mui]".
            if (string.Equals(normalizedLanguage, "mui", StringComparison.OrdinalIgnoreCase))
            {
                return FormatDisplayName("Multilingual", normalizedLanguage);
            }

            try
            {
                // CultureInfo.GetCultureInfo throws CultureNotFoundException for a name it does
                // not recognise, which the catch below turns into a plain fallback.
                var culture = CultureInfo.GetCultureInfo(normalizedLanguage);
                return FormatDisplayName(culture.NativeName, normalizedLanguage);
            }
            catch (CultureNotFoundException)
            {
                // An unknown code is returned trimmed and without brackets, so the option still
                // shows a distinct label instead of failing.
                return normalizedLanguage;
            }
        }

        private static string FormatDisplayName(string languageName, string language)
        {
            // For example, ("Dansk", "da") gives "Dansk [da]".
            return $"{languageName} [{language}]";
        }
    }

    public sealed class LanguageFilterOption : BindableBase
    {
        public LanguageFilterOption(string language, bool isSelected = false)
        {
            // Language keeps the caller's string untrimmed, while DisplayName is built from the
            // trimmed form, so the two can differ in surrounding whitespace.
            this.Language = language;
            this.DisplayName = LanguageDisplayNameProvider.GetDisplayName(language);
            // Writing the field directly means that constructing with isSelected true raises
            // neither PropertyChanged nor SelectionChanged.
            this._isSelected = isSelected;
        }

        public string Language { get; }

        public string DisplayName { get; }

        private bool _isSelected;
        public bool IsSelected
        {
            get => this._isSelected;
            set
            {
                // SetProperty returns false when the value is unchanged, so assigning the current
                // value again raises no SelectionChanged.
                if (this.SetProperty(ref this._isSelected, value))
                {
                    this.SelectionChanged?.Invoke(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Raised with the option itself as sender and EventArgs.Empty, after a real change of
        /// IsSelected made through the setter.
        /// </summary>
        public event EventHandler SelectionChanged;
    }
}
