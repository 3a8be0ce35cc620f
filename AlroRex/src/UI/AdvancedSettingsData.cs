/*
 * Holds the proxy, local content and log folder options as plain properties with no validation.
 */
namespace AlroRex.UI
{
    /// <summary>
    /// The proxy password is kept in plain text in this object.
    /// </summary>
    public class AdvancedSettingsData
    {
        public string ProxyUrl { get; set; }
        public int ProxyPort { get; set; }
        public string ProxyLogin { get; set; }
        public string ProxyPassword { get; set; }
        public string LocalContentPath { get; set; }
        public string LogFolderPath { get; set; }
        public bool UseProxyAuth { get; set; }
        public bool UseExplicitProxy { get; set; }
        public bool UseLocalContentFirst { get; set; }
        public string InvalidLogPath { get; set; }
    }
}
