using System;
using System.Diagnostics;
using System.Reflection;

namespace CalteVan.Helpers
{
    /// <summary>
    /// The version of the running settings program (this assembly): its file's product version,
    /// or the assembly version when that does not parse.
    /// </summary>
    public static class UiVersionHelper
    {
        /// <summary>The running UI's version; null when it cannot be read.</summary>
        public static Version GetRunningUiVersion()
        {
            try
            {
                Assembly assembly = typeof(UiVersionHelper).Assembly;
                string location = assembly.Location;
                if (!string.IsNullOrEmpty(location))
                {
                    string productVersion = FileVersionInfo.GetVersionInfo(location).ProductVersion;
                    if (Version.TryParse(productVersion?.Split('+', ' ')[0], out Version parsed))
                    {
                        return parsed;
                    }
                }

                return assembly.GetName().Version;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
