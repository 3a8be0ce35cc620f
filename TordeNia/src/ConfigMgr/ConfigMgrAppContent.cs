/*
 * Describes one application content folder, reading its creation time and a package ID from the
 * folder's settings, and ranks instances for sorting. The folder's name must be a GUID, because
 * the constructor parses it with Guid.Parse, which throws otherwise.
 */
using System;
using System.IO;
using evlaDex.Shared.Models;

namespace TordeNia.ConfigMgr {
    public class ConfigMgrAppContent : IComparable<ConfigMgrAppContent> {
        public ConfigMgrAppContent(string contentPath, bool isLatest, int supersedenceIndex, bool isRetained) {
            DirectoryInfo info = new DirectoryInfo(contentPath);

            CreationTime = info.CreationTime;

            Latest = isLatest;

            PackageId = ResolvePackageId(contentPath);

            PackageDirectory = info;

            RetainedApp = isRetained;

            // An index of zero or more marks the content superseded; a negative index means not
            // superseded.
            Superseded = supersedenceIndex >= 0;

            SupersedenceIndex = supersedenceIndex;

            UpdateId = Guid.Parse(info.Name);
        }

        public DateTime CreationTime { get; set; }
        public bool Latest { get; set; }
        public string PackageId { get; set; }
        public DirectoryInfo PackageDirectory { get; set; }
        public bool RetainedApp { get; set; }
        public bool Superseded { get; set; }
        public int SupersedenceIndex { get; }
        public Guid UpdateId { get; set; }

        private static string ResolvePackageId(string contentPath) {
            AppSettings appSettingsinstance = new AppSettings(contentPath, false);

            return appSettingsinstance.PackageID;
        }

        /// <summary>
        /// Orders higher supersedence indexes first, then newer creation times first. For example,
        /// indexes 2 and 0 put the 2 first, and with equal indexes the later CreationTime comes
        /// first. A null other is ranked after this instance.
        /// </summary>
        public int CompareTo(ConfigMgrAppContent other) {
            if (other == null) {
                return -1;
            }

            if (SupersedenceIndex > other.SupersedenceIndex) {
                return -1;
            }

            if (SupersedenceIndex < other.SupersedenceIndex) {
                return 1;
            }

            return DateTime.Compare(other.CreationTime, CreationTime);
        }
    }
}
