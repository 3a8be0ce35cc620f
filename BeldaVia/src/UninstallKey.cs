using Microsoft.Win32;
using System;


namespace BeldaVia
{
    /// <summary>
    /// Values from one uninstall registry entry. A missing string value becomes an empty string.
    /// </summary>
    public class UninstallKey
    {
        public string QuietUninstallString { get; set; } = string.Empty;

        public string UninstallString { get; set; } = string.Empty;

        /// <summary>
        /// Sets only name and version. The uninstall strings stay empty and SystemComponent stays
        /// 0.
        /// </summary>
        public UninstallKey(string _displayName, string _displayVersion)
        {
            this.DisplayName = _displayName;
            this.DisplayVersion = _displayVersion;
        }

        public UninstallKey(RegistryKey registryKey)
        {
            this.DisplayName = registryKey.GetValue("DisplayName", string.Empty).ToString();
            this.DisplayVersion = registryKey.GetValue("DisplayVersion", string.Empty).ToString();
            this.QuietUninstallString = registryKey.GetValue("QuietUninstallString", string.Empty).ToString();
            try
            {
                // A non-integer SystemComponent falls back to 0, so the whole entry still loads.
                this.SystemComponent = int.Parse(registryKey.GetValue("SystemComponent", "0").ToString());
            }
            catch (Exception)
            {
                this.SystemComponent = 0;
            }
            this.UninstallString = registryKey.GetValue("UninstallString", string.Empty).ToString();
        }

        public string DisplayName { get; set; }

        public string DisplayVersion { get; set; }
        public int SystemComponent { get; set; }
    }
}
