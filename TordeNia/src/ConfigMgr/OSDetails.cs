/*
 * Carries an operating system's version range, name, platform and identifier, and classifies the
 * identifier by version markers.
 */
using System;

namespace TordeNia.ConfigMgr
{
    public class OSDetails
    {
        public string MaxVersion { get; set; } = string.Empty;
        public string MinVersion { get; set; } = string.Empty;
        public string Name { get; set; } = string.Empty;
        public string Platform { get; set; } = string.Empty;
        public string UniqueID { get; set; } = string.Empty;

        /// <summary>
        /// Matches case-sensitive substrings of UniqueID, so the default empty identifier returns
        /// false.
        /// </summary>
        public bool IsWindows10OrHigher() {
            return (UniqueID.Contains("Windows_10") || UniqueID.Contains("Windows_Server_2016") || UniqueID.Contains("Windows_Server_2019_and_higher"));
        }
    }
}
