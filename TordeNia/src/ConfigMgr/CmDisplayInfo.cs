/*
 * Holds the localized text shown for an application in one language: title, description,
 * publisher, version, icon, tags, categories and links. InfoUrl and PrivacyUrl are Uri objects, so
 * each value must be a parsed URI rather than raw text.
 */
#nullable enable
using System;
using System.Collections.Generic;

namespace TordeNia.ConfigMgr {
    public class CMDisplayInfo {
        public string? Description { get; set; }
        public string? Icon { get; set; }
        public Uri? InfoUrl { get; set; }
        public string? InfoUrlText { get; set; }
        public bool IsChanged { get; set; }
        public bool IsReadOnly { get; set; }
        public string? Language { get; set; }
        public Uri? PrivacyUrl { get; set; }
        public string? Publisher { get; set; }
        public DateTime? ReleaseDate { get; set; }
        public IList<string>? Tags { get; set; }
        public string? Title { get; set; }
        public IList<string>? UserCategories { get; set; }
        public string? Version { get; set; }
    }
}
