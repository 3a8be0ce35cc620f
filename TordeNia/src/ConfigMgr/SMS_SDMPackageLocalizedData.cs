/*
 * Pairs a locale ID with the localized data string for that locale.
 */
#nullable enable
namespace TordeNia.ConfigMgr {
    public class SMS_SDMPackageLocalizedData {
        public int LocaleID { get; set; }
        public string? LocalizedData { get; set; }
    }
}
