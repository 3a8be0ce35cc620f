/*
 * Checks a published XML manifest for newer production, preview and internal preview builds of the
 * service and, on request, downloads the matching MSI, checks its signature and starts msiexec on
 * it. The constructor downloads and parses the manifest once into LatestVersions and reads the
 * installed version from the registry, so every later comparison and upgrade uses that snapshot.
 * Upgrade picks the highest release the caller's flags allow, records that version under
 * NextVersion, clears any planned upgrade date, then starts the installer without waiting for it.
 * Static helpers read and write the last check date, the planned upgrade date and the next version
 * through one shared registry provider.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using AlroRex.Net;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using PelbeFen;
using CylaTra;
using VellaRix;
using TordeNia;


namespace AlroRex.SelfUpdater
{
    public class SelfUpdater
    {
        /// <summary>
        /// Registry value that Upgrade sets to the version being installed; GetNextVersion reads it
        /// and UntagRegistryForAutoUpgrade deletes it.
        /// </summary>
        private const string _nextVersionValueName = "NextVersion";
        /// <summary>
        /// Registry value holding a planned upgrade time, written in the sortable "s" format and
        /// read back as UTC.
        /// </summary>
        private const string _plannedUpgradeDateValueName = "PlannedSelfUpgradeDate";
        /// <summary>
        /// Manifest parsed by GetVersionFromXml; this URL and the three installer URLs below all
        /// hang off Enums.LicenseBaseUri.
        /// </summary>
        private readonly string _latestVersionUrl = Enums.LicenseBaseUri + "downloads/xml/latestversion.xml";
        private readonly string _latestProductionReleaseURL = Enums.LicenseBaseUri + "downloads/publishingservice/RallaTix-Publishing-Service.msi";
        private readonly string _latestPreviewReleaseURL = Enums.LicenseBaseUri + "downloads/publishingservice/RallaTix-Publishing-Service-Preview.msi";
        private readonly string _latestInternalPreviewReleaseURL = Enums.LicenseBaseUri + "downloads/publishingservice/RallaTix-Publishing-Service-InternalPreview.msi";
        /// <summary>
        /// Shared by every static helper, so all of them work on the LocalMachine values of the
        /// same provider.
        /// </summary>
        private static readonly IRegistry _registryProvider = new VelverenServiceRegistry();

        /// <summary>
        /// Order matters: the downloader must be set before GetLatestVersion is called. Any
        /// download, parse or registry failure here throws out of the constructor, so no instance
        /// is created.
        /// </summary>
        public SelfUpdater(IDownloader downloader, ICertificateValidationManager certificateValidator)
        {
            CertificateValidator = certificateValidator;
            Downloader = downloader;

            // The manifest goes into a temporary file inside a temporary folder and is fully
            // parsed before both are disposed, so nothing is read from them afterwards.
            using (var folder = new DisposableFolder())
            {
                using (var file = new DisposableFile(folder.FullName))
                {
                    LatestVersions = GetLatestVersion(file.FullName);
                }
            }

            CurrentVersion = GetCurrentVersion();
        }

        public Version CurrentVersion { get; } = new Version(9999, 9999, 9999, 9999);
        public AvailableReleases LatestVersions { get; } = new AvailableReleases();

        private ICertificateValidationManager CertificateValidator { get; }
        private IDownloader Downloader { get; }

        public bool IsNewerVersionAvailable(bool allowPreviewBuilds, bool allowInternalPreviewBuilds)
        {
            try
            {
                Logger.Write(string.Format("The current version is: {0}", CurrentVersion));
                Logger.Write(string.Format("The latest production version is: {0}", LatestVersions.ProductionVersionNumber));

                if (LatestVersions.PreviewVersionNumber != null)
                    Logger.Write(string.Format("The latest preview version is: {0}", LatestVersions.PreviewVersionNumber));

                if (LatestVersions.InternalPreviewVersionNumber != null)
                    Logger.Write(string.Format("The latest internal preview version is: {0}", LatestVersions.InternalPreviewVersionNumber));

                if (CurrentVersion.CompareTo(LatestVersions.GetGreaterVersionNumber(allowPreviewBuilds, allowInternalPreviewBuilds)) < 0)
                {
                    Logger.Write("A newer version of the publishing service is available");
                    return true;
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("while searching for a newer version: ", e);
            }

            return false;
        }

        public static Version GetCurrentVersion()
        {
            // Version's string constructor throws if the stored value is missing or not in dotted
            // numeric form, so this call fails rather than returning a default.
            return new Version(_registryProvider.GetRegistryValue("Version", Enums.RegistryBaseKey.LocalMachine));
        }

        public AvailableReleases GetLatestVersion(string filePath)
        {
            Downloader.DownloadFile(new Uri(_latestVersionUrl), filePath);

            // Waits half a second at most once when the file is not there yet; if it is still
            // missing, ReadAllText throws to the caller.
            if (!File.Exists(filePath))
                Thread.Sleep(500);

            return GetVersionFromXml(File.ReadAllText(filePath));
        }

        // This function retrieves the published versions of the publishing service from an XML string.
        public static AvailableReleases GetVersionFromXml(string xmlFragment)
        {
            var xDocument = XDocument.Parse(xmlFragment);
            var versions = new AvailableReleases();

            // Only direct children of the root are read; names not listed in the switch are
            // ignored, and a later element of the same name overwrites an earlier one.
            foreach (var element in xDocument.Root.Elements())
            {
                // An element written with no content, such as a self-closing tag, is skipped and
                // leaves its version unset.
                if (element == null || element.IsEmpty) continue;

                switch (element.Name.LocalName)
                {
                    case "latestversion":
                        // A value that is not a valid version throws out of the whole method,
                        // unlike ring parsing below, which is guarded per entry.
                        versions.ProductionVersionNumber = new Version(element.Value);

                        if (element.Attribute("minimumVersion") != null)
                            versions.MinimumVersion = new Version(element.Attribute("minimumVersion").Value);
                        break;
                    case "latestpreviewversion":
                        versions.PreviewVersionNumber = new Version(element.Value);
                        break;
                    case "latestinternalpreviewversion":
                        versions.InternalPreviewVersionNumber = new Version(element.Value);
                        break;
                    case "phasedRollout":
                        // The timestamp attribute is required on this element; without it the call
                        // throws before any ring is read.
                        versions.Timestamp = GetTimestamp(element.Attribute("timestamp").Value);

                        // Each child maps its rank attribute to an integer value, so rank="2" with
                        // text 5 gives Rings[2] = 5.
                        foreach (var ringElements in element.Elements())
                        {
                            try
                            {
                                var rank = int.Parse(ringElements.Attribute("rank").Value);
                                var availableVersion = ringElements.Value;

                                // The first entry for a rank wins; later duplicates are only
                                // logged as warnings.
                                if (versions.Rings.ContainsKey(rank))
                                {
                                    Logger.Write(string.Format("Ring {0} is define several times.", rank), Logger.Severity.Warning);
                                    continue;
                                }

                                versions.Rings.Add(rank, Convert.ToInt32(availableVersion));
                            }
                            catch (Exception ex)
                            {
                                Logger.WriteException("parsing the latestVersion file. Rings cannot be parsed properly.", ex);
                            }
                        }
                        break;
                }
            }

            return versions;
        }

        // This functions parses a string and retrieves the timestamp.
        // The timestamp must follew an UTC ISO 8601 format 
        public static DateTime GetTimestamp(string value)
        {
            // Parsing uses the invariant culture so the result does not depend on the machine
            // locale; the value is kept in UTC, or converted to UTC when it carries a zone.
            var localTime = DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
            // Forces the Kind to Utc, so a value carrying an offset such as +02:00 ends up two
            // hours earlier and marked as UTC.
            return DateTime.SpecifyKind(localTime, DateTimeKind.Utc);
        }

        /// <summary>
        /// Every failure, from download to process start, is caught and logged, so the caller gets
        /// no exception and no result telling whether the installer ran.
        /// </summary>
        public void Upgrade(bool allowPreviewBuild, bool allowInternalPreviewBuild, InteractionLevel interactionLevel = InteractionLevel.Silent, bool openAfterUpgrade = false)
        {
            var updateDirectory = FileSystem.GetSystemTempFolder();
            var newVersionInstallerTempPath = Path.Combine(updateDirectory, "RallaTix-Publishing-Service.msi");
            var logFilePath = Path.Combine(updateDirectory, "RallaTix-Publishing-Service_Upgrade.log");
            // With ProgressBar and openAfterUpgrade the arguments read "/i
            // <temp>\RallaTix-Publishing-Service.msi /qb /L*V
            // <temp>\RallaTix-Publishing-Service_Upgrade.log OPENAFTERUPGRADE=1"; Silent uses /qn
            // instead of /qb.
            var upgradeDetails = QuotePathIfRequired(newVersionInstallerTempPath) + " " + (interactionLevel == InteractionLevel.ProgressBar ? "/qb" : "/qn") + " /L*V " + QuotePathIfRequired(logFilePath) +
                                 (openAfterUpgrade ? " OPENAFTERUPGRADE=1" : string.Empty);

            var path = "MsiExec.exe";
            var args = "/i " + upgradeDetails;

            try
            {
                // Any result other than the two preview types falls through to the production
                // installer.
                var releaseType = LatestVersions.GetGreaterRelease(allowPreviewBuild, allowInternalPreviewBuild);

                if (releaseType == Enums.ReleaseType.InternalPreview)
                {
                    Logger.Write("Downloading internal preview build");
                    Downloader.DownloadFile(new Uri(_latestInternalPreviewReleaseURL), newVersionInstallerTempPath);
                }
                else if (releaseType == Enums.ReleaseType.Preview)
                {
                    Logger.Write("Downloading preview build");
                    Downloader.DownloadFile(new Uri(_latestPreviewReleaseURL), newVersionInstallerTempPath);
                }
                else
                {
                    Logger.Write("Downloading stable build");
                    Downloader.DownloadFile(new Uri(_latestProductionReleaseURL), newVersionInstallerTempPath);
                }

                // The signature is checked before any registry change, so a rejected file leaves
                // NextVersion and the planned date untouched.
                if (!CertificateValidator.ValidateFileSignature(newVersionInstallerTempPath))
                {
                    Logger.Write("The downloaded file for the upgrade is not trusted.", Logger.Severity.Warning);
                    return;
                }

                var info = new ProcessStartInfo(path, args);

                Logger.Write("Self-update beginning, the service will be restarted during the upgrade");
                Logger.Write("Starting self-update, the command line is: " + path + " " + args);

                // NextVersion is written before msiexec starts, so the version being installed is
                // already recorded while the installer runs.
                TagRegistryForAutoUpgrade(allowPreviewBuild, allowInternalPreviewBuild);

                if (HasPendingSelfUpgradeDate())
                {
                    try
                    {
                        // A failure to clear the planned date is logged on its own so the
                        // installer still starts.
                        DeletePendingSelfUpgradeDate();
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteException("while deleting the SelfUpgradeDate flag", ex);
                    }
                }

                // Starts msiexec and returns at once without waiting for the installation to
                // finish.
                Process.Start(info);

            }
            catch (Exception e)
            {
                Logger.WriteException("while upgrading the publishing service to the latest release.", e);
            }
        }

        public static string QuotePathIfRequired(string path)
        {
            // Only a space triggers quoting; "C:\My Temp\a.msi" becomes "\"C:\My Temp\a.msi\"",
            // and a path without spaces is returned as is.
            if (path.Contains(" "))
                return "\"" + path + "\"";
            else
                return path;
        }

        public static string GetLastCheckDate()
        {
            // Returns the raw stored string with no parsing.
            return _registryProvider.GetRegistryValue("LastCheckDate", Enums.RegistryBaseKey.LocalMachine);
        }

        public static void SetLastCheckDate()
        {
            try
            {
                // Stored as local time in the current culture's format; any write error is
                // swallowed.
                _registryProvider.SetRegistryValue("LastCheckDate", DateTime.Now.ToString(), Enums.RegistryBaseKey.LocalMachine);
            }
            catch { }
        }


        public static void DeletePendingSelfUpgradeDate()
        {
            _registryProvider.DeleteRegistryValue(_plannedUpgradeDateValueName, Enums.RegistryBaseKey.LocalMachine);
        }

        public static DateTime GetPendingSelfUpgradeDate()
        {
            // Parses with the current culture and only relabels the result as UTC without shifting
            // it; throws if the value is missing or unparsable, so check HasPendingSelfUpgradeDate
            // first.
            return DateTime.SpecifyKind(DateTime.Parse(_registryProvider.GetRegistryValue(_plannedUpgradeDateValueName, Enums.RegistryBaseKey.LocalMachine)), DateTimeKind.Utc);
        }

        /// <summary>
        /// True only when the value exists, is non-empty and parses as a date; any read error
        /// yields false.
        /// </summary>
        public static bool HasPendingSelfUpgradeDate()
        {
            try
            {
                if (!string.IsNullOrEmpty(_registryProvider.GetRegistryValue(_plannedUpgradeDateValueName, Enums.RegistryBaseKey.LocalMachine)))
                {
                    return DateTime.TryParse(_registryProvider.GetRegistryValue(_plannedUpgradeDateValueName, Enums.RegistryBaseKey.LocalMachine), out _);
                }
            }
            catch { }

            return false;
        }

        public static void SetPendingSelfUpgradeDate(DateTime scheduleDate)
        {
            // The "s" pattern writes yyyy-MM-ddTHH:mm:ss with no zone, and
            // GetPendingSelfUpgradeDate reads it back as UTC, so pass a UTC time for the round
            // trip to keep its meaning.
            _registryProvider.SetRegistryValue(_plannedUpgradeDateValueName, scheduleDate.ToString("s"), Enums.RegistryBaseKey.LocalMachine);
        }

        /// <summary>
        /// Returns null when the value is empty, not a valid version or cannot be read; read errors
        /// are also logged.
        /// </summary>
        public static Version GetNextVersion()
        {
            Version nextVersion = null;

            try
            {
                var registryContent = _registryProvider.GetRegistryValue(_nextVersionValueName, Enums.RegistryBaseKey.LocalMachine);

                if (!string.IsNullOrEmpty(registryContent))
                {
                    if (Version.TryParse(registryContent, out nextVersion))
                        return nextVersion;
                }
            }
            catch (Exception e)
            {
                Logger.WriteException("checking if an auto-upgrade has occurred.", e);
            }

            return nextVersion;
        }

        private void TagRegistryForAutoUpgrade(bool allowPreviewBuild, bool allowInternalPreviewBuild)
        {
            try
            {
                // Any failure, including a null greatest version, is logged and does not stop the
                // upgrade.
                _registryProvider.SetRegistryValue(_nextVersionValueName, LatestVersions.GetGreaterVersionNumber(allowPreviewBuild, allowInternalPreviewBuild).ToString(), Enums.RegistryBaseKey.LocalMachine);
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
                // Deletion errors are logged, not thrown.
                _registryProvider.DeleteRegistryValue(_nextVersionValueName, Enums.RegistryBaseKey.LocalMachine);
            }
            catch (Exception ex)
            {
                Logger.WriteException("untagging the registry with next release number for Auto-upgrade.", ex);
            }
        }

        /// <summary>
        /// Silent maps to the msiexec /qn switch and ProgressBar to /qb.
        /// </summary>
        public enum InteractionLevel
        {
            Silent,
            ProgressBar
        }
    }
}
