/*
 * Normalizes language values for the product list's language dropdown, matches a product against
 * the selected languages, and builds the dropdown's distinct, sorted option list. Both the
 * matching and the option list go through Normalize, so blank languages are treated as "mui"
 * throughout.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace AlroRex.Services.ProductTree
{
    /// <summary>
    /// Helpers for the product list's language dropdown. An empty language field means "MUI"
    /// (multilingual) — the default for products whose installer covers all languages.
    /// </summary>
    public static class ProductLanguageFilter
    {
        public const string MuiLanguage = "mui";

        /// <summary>
        /// Blank or null becomes "mui" and anything else is trimmed, e.g. " en-US " gives "en-US".
        /// </summary>
        public static string Normalize(string language) =>
            string.IsNullOrWhiteSpace(language) ? MuiLanguage : language.Trim();

        public static bool Matches(string productLanguage, IReadOnlyCollection<string> selectedLanguages)
        {
            // With no selection, every product matches.
            if (selectedLanguages == null || selectedLanguages.Count == 0)
                return true;

            var normalized = Normalize(productLanguage);
            // Both sides are normalized, so a product with an empty language matches a selected
            // "MUI".
            return selectedLanguages.Any(lang =>
                string.Equals(normalized, Normalize(lang), StringComparison.OrdinalIgnoreCase));
        }

        public static List<string> BuildOptions(IEnumerable<string> productLanguages)
        {
            // Case-insensitive keys keep the first spelling seen: "EN" then "en" yields only "EN".
            var unique = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (productLanguages != null)
            {
                foreach (var lang in productLanguages)
                {
                    var value = Normalize(lang);
                    if (!unique.ContainsKey(value))
                        unique[value] = value;
                }
            }

            // Options are sorted case-insensitively for the dropdown.
            return unique.Values.OrderBy(value => value, StringComparer.OrdinalIgnoreCase).ToList();
        }
    }
}
