/*
 * Checks a remote XML feed for the latest production and preview versions, compares them with the
 * version stored in the registry, and runs an MSI self-upgrade. The constructor downloads and
 * parses the feed into LatestVersions and then reads CurrentVersion, so both are set before
 * IsNewerVersionAvailable or Upgrade use them. Upgrade downloads the chosen channel's installer,
 * checks its signature, records the target version under NextVersion, clears any planned upgrade
 * date and then launches MsiExec. Static helpers read and write the registry values for the last
 * check date, the planned upgrade date and the next version.
 */
using System;
using System.IO;
using System.Threading;
using System.Xml.Linq;
using System.Linq;
using VellaRix;
using LanviNor;
using TorvaVel;
using SolreLin;
using Logger = VellaRix.Logger;
using System.Diagnostics;
using AlroRex;
using CylaTra;
using PelbeFen;

namespace ZalvaTix
{
    public class SelfUpdater
    {
        const string _nextVersionValueName = "NextVersion";
        const string _plannedUpgradeDateValueName = "PlannedSelfUpgradeDate";
        private readonly string _latestVersionUrl = License.LicenseBaseUri + "downloads/xml/latestversion.xml";
        private readonly string _latestProductionReleaseURL = License.LicenseBaseUri + "downloads/publishingservice/RallaTix-Publishing-Service.msi";
        private readonly string _latestPreviewReleaseURL = License.LicenseBaseUri + "downloads/publishingservice/RallaTix-Publishing-Service-Preview.msi";

        public Version CurrentVersion { get; } = new Version(9999, 9999, 9999, 9999);
        public AvailableReleases LatestVersions { get; } = new AvailableReleases();
        private ICertificateValidationManager CertificateValidator { get; }
        private IDownloader Downloader { get; }

        /// <summary>
        /// Any failure to download or parse the feed, or a missing Version registry value,
        /// propagates out of the constructor. The initializers of both properties are replaced
        /// here.
        /// </summary>
        public SelfUpdater(IDownloader downloader, ICertificateValidationManager certificateValidator)
        {
            CertificateValidator = certificateValidator;
            Downloader = downloader;

            // The feed is written to a temporary file that is disposed as soon as it has been
            // parsed.
            using (var folder = new DisposableFolder())
            using (var file = new DisposableFile(folder.FullName))
            {
                LatestVersions = GetLatestVersion(file.FullName);
            }

            CurrentVersion = GetCurrentVersion();
        }

        /// <summary>
        /// Returns true only when the current version is strictly lower than the newer allowed
        /// release. Any exception, such as a missing production version, is logged and yields
        /// false.
        /// </summary>
        public bool IsNewerVersionAvailable(bool allowPreviewBuilds)
        {
            try
            {
                Logger.Write($"The current version is: {CurrentVersion}");
                Logger.Write($"The latest production version is: {LatestVersions.ProductionVersionNumber}");
                if (LatestVersions.PreviewVersionNumber != null)
                    Logger.Write($"The latest preview version is: {LatestVersions.PreviewVersionNumber}");

                if (CurrentVersion.CompareTo(LatestVersions.GetGreaterVersionNumber(allowPreviewBuilds)) < 0)
                {
                    Logger.Write("A newer version of the publishing service is available");
                    return true;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while searching for a newer version: ", ex);
            }

            return false;
        }

        public static Version GetCurrentVersion()
        {
            return new Version(RegistryHelper.GetRegistryValue("Version"));
        }

        /// <summary>
        /// If the file is not there right after the download, it waits 500 ms once. ReadAllText
        /// then throws if the file is still missing.
        /// </summary>
        public AvailableReleases GetLatestVersion(string filePath)
        {
            Downloader.DownloadFile(new Uri(_latestVersionUrl), filePath);

            if (!File.Exists(filePath))
                Thread.Sleep(500);

            return GetVersionFromXml(File.ReadAllText(filePath));
        }

        /// <summary>
        /// Only the direct children of the root are read, and self-closing or empty elements are
        /// skipped. For example, &lt;latestversion
        /// minimumVersion="1.0"&gt;2.1&lt;/latestversion&gt; sets production 2.1 with minimum 1.0.
        /// Unknown element names are ignored.
        /// </summary>
        public static AvailableReleases GetVersionFromXml(string xmlFragment)
        {
            var document = XDocument.Parse(xmlFragment);

            var releases = new AvailableReleases();
            foreach (var element in document.Root.Elements())
            {
                if (element == null || element.IsEmpty)
                    continue;

                switch (element.Name.LocalName)
                {
                    case "latestversion":
                        releases.ProductionVersionNumber = new Version(element.Value);
                        if (element.Attribute("minimumVersion") != null)
                            releases.MinimumVersion = new Version(element.Attribute("minimumVersion").Value);
                        break;
                    case "latestpreviewversion":
                        releases.PreviewVersionNumber = new Version(element.Value);
                        break;
                    case "phasedRollout":
                        // The timestamp attribute is required here. This lookup is outside the
                        // per-ring try, so a missing attribute makes the whole parse throw.
                        releases.Timestamp = GetTimestamp(element.Attribute("timestamp").Value);

                        foreach (var subElement in element.Elements())
                        {
                            try
                            {
                                // Each ring is a child element whose rank attribute is the ring
                                // number and whose text is the number of days.
                                int ringNumber = int.Parse(subElement.Attribute("rank").Value); ;
                                string numberOfDays = subElement.Value;
                                // For a duplicated rank, the first value is kept and later ones
                                // are only logged.
                                if (releases.Rings.ContainsKey(ringNumber))
                                {
                                    Logger.Write(string.Format("Ring {0} is define several times.", ringNumber), Logger.Severity.Warning);
                                    continue;
                                }
                                releases.Rings.Add(ringNumber, Convert.ToInt32(numberOfDays));
                            }
                            catch (Exception ex)
                            {
                                Logger.WriteException("parsing the latestVersion file. Rings cannot be parsed properly.", ex);
                                continue;
                            }
                        }
                        break;
                    default:
                        break;
                }
            }
            return releases;
        }

        public static DateTime GetTimestamp(string value)
        {
            // Parsed with the invariant culture. The result is kept in UTC, or converted to UTC
            // when the value carries a zone.
            return DateTime.SpecifyKind(DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal | System.Globalization.DateTimeStyles.AssumeUniversal), DateTimeKind.Utc);
        }

        public enum InteractionLevel
        {
            Silent = 0,
            ProgressBar = 1
        }

        /// <summary>
        /// Builds a line such as /i &lt;msi&gt; /qn /log &lt;log&gt;, where /qb replaces /qn for
        /// the progress bar and OPENAFTERUPGRADE=1 is appended on request. Every failure is logged
        /// rather than thrown.
        /// </summary>
        public void Upgrade(bool allowPreviewBuild, InteractionLevel interactionLevel = InteractionLevel.Silent, bool openAfterUpgrade = false)
        {
            string tempFolder = FileSystem.GetSystemTempFolder();
            string msi = Path.Combine(tempFolder, "RallaTix-Publishing-Service.msi");
            string upgradeLog = Path.Combine(tempFolder, "RallaTix-Publishing-Service_Upgrade.log");
            string command = "MsiExec.exe";
            string joined = "/i " + QuotePathIfRequired(msi) + " " + (interactionLevel == InteractionLevel.ProgressBar ? "/qb" : "/qn") + " /log " + QuotePathIfRequired(upgradeLog) + (openAfterUpgrade ? " OPENAFTERUPGRADE=1" : string.Empty);
            try
            {
                // Both channels download to the same temporary path, so the signature check below
                // always covers the file that is about to run.
                if (LatestVersions.GetGreaterRelease(allowPreviewBuild) == Enums.ReleaseType.PreviewBuild)
                {
                    Logger.Write("Downloading preview build");
                    Downloader.DownloadFile(new Uri(_latestPreviewReleaseURL), msi);
                }
                else
                {
                    Logger.Write("Downloading stable build");
                    Downloader.DownloadFile(new Uri(_latestProductionReleaseURL), msi);
                }

                // MsiExec is started only when the signature check passes. Otherwise nothing is
                // tagged or launched.
                if (CertificateValidator.ValidateFileSignature(msi))
                {
                    ProcessStartInfo upgradeProcess = new ProcessStartInfo(command, joined);
                    Logger.Write("Self-update beginning, the service will be restarted during the upgrade");
                    Logger.Write("Starting self-update, the command line is: " + command + " " + joined);

                    // NextVersion and the cleared planned date are written before the installer
                    // starts, because the service is restarted during the upgrade. A failure to
                    // delete the date is logged and does not stop the install.
                    TagRegistryForAutoUpgrade(allowPreviewBuild);

                    if (HasPendingSelfUpgradeDate())
                    {
                        try
                        {
                            DeletePendingSelfUpgradeDate();
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteException("while deleting the SelfUpgradeDate flag", ex);
                        }
                    }

                    Process.Start(upgradeProcess);
                }
                else
                {
                    Logger.Write("The downloaded file for the upgrade is not trusted.", Logger.Severity.Warning);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException("while upgrading the publishing service to the latest release.", ex);
            }
        }

        /// <summary>
        /// Wraps a path in double quotes only when it contains a space, so it stays one MsiExec
        /// argument. For example, C:\Temp dir\x.msi becomes "C:\Temp dir\x.msi".
        /// </summary>
        public static string QuotePathIfRequired(string path)
        {
            if (path.Contains(" "))
                return "\"" + path + "\"";

            return path;
        }

        public static string GetLastCheckDate()
        {
            return RegistryHelper.GetRegistryValue("LastCheckDate");
        }

        /// <summary>
        /// Stores the local time formatted with the current culture. Any error is ignored.
        /// </summary>
        public static void SetLastCheckDate()
        {
            try
            {
                RegistryHelper.SetRegistryValue("LastCheckDate", DateTime.Now.ToString());
            }
            catch
            {
            }
        }

        public static void DeletePendingSelfUpgradeDate()
        {
            RegistryHelper.DeleteRegistryValue(_plannedUpgradeDateValueName);
        }

        /// <summary>
        /// Parses the stored value with the current culture and marks it as UTC without converting
        /// it. It throws if the value is missing or cannot be parsed, so callers can test
        /// HasPendingSelfUpgradeDate first.
        /// </summary>
        public static DateTime GetPendingSelfUpgradeDate()
        {
            return DateTime.SpecifyKind(DateTime.Parse(RegistryHelper.GetRegistryValue(_plannedUpgradeDateValueName)), DateTimeKind.Utc);
        }

        /// <summary>
        /// True only when the value exists and parses as a date. A registry error counts as no
        /// pending date.
        /// </summary>
        public static bool HasPendingSelfUpgradeDate()
        {
            try
            {
                if (!string.IsNullOrEmpty(RegistryHelper.GetRegistryValue(_plannedUpgradeDateValueName)) && DateTime.TryParse(RegistryHelper.GetRegistryValue(_plannedUpgradeDateValueName), out DateTime result))
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// The "s" format writes a sortable value without a zone, such as 2000-01-31T08:00:00.
        /// </summary>
        public static void SetPendingSelfUpgradeDate(DateTime scheduleDate)
        {
            RegistryHelper.SetRegistryValue(_plannedUpgradeDateValueName, scheduleDate.ToString("s"));
        }

        /// <summary>
        /// Returns null when the value is absent, is not a valid version, or cannot be read. A read
        /// error is logged.
        /// </summary>
        public static Version GetNextVersion()
        {
            Version upgradingTo = null;
            try
            {
                string nextVersion = RegistryHelper.GetRegistryValue(_nextVersionValueName);
                if (!string.IsNullOrEmpty(nextVersion) && Version.TryParse(nextVersion, out upgradingTo))
                    return upgradingTo;
            }
            catch (Exception ex)
            {
                Logger.WriteException("checking if an auto-upgrade has occurred.", ex);
            }

            return upgradingTo;
        }

        /// <summary>
        /// Records the version being installed. A registry failure is logged and does not stop the
        /// upgrade.
        /// </summary>
        private void TagRegistryForAutoUpgrade(bool allowPreviewBuild)
        {
            try
            {
                RegistryHelper.SetRegistryValue(_nextVersionValueName, LatestVersions.GetGreaterVersionNumber(allowPreviewBuild).ToString());
            }
            catch (Exception ex)
            {
                Logger.WriteException("while tagging the registry with next release number for Auto-upgrade.", ex);
            }
        }

        public static void UntagRegistryForAutoUpgrade()
        {
            try
            {
                RegistryHelper.DeleteRegistryValue(_nextVersionValueName);
            }
            catch (Exception ex)
            {
                Logger.WriteException("untagging the registry with next release number for Auto-upgrade.", ex);
            }
        }
    }
}
