using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text.RegularExpressions;
using CylaTra;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Keeps local copies of downloaded service installers for self-update, in a folder
    /// under the install directory that only SYSTEM, Administrators and the current identity
    /// can access. Cleanup is best effort and never throws.
    /// </summary>
    public class SelfUpdateInstallerCache
    {
        /// <summary>Newest installers kept by <see cref="Cleanup"/>.</summary>
        public const int InstallersToKeep = 3;

        internal const string CacheFolderName = "SelfUpdate";
        internal const string StagingFolderName = "staging";
        internal const string FileNamePrefix = "rallatix-publishing-service.";

        /// <summary>
        /// The pattern requires 2 to 4 numeric parts and nothing else.
        /// "rallatix-publishing-service.1.2.3.msi" matches, while "...1.msi" or "...1.2-beta.msi"
        /// do not and are ignored by cleanup.
        /// </summary>
        private static readonly Regex _fileNamePattern = new Regex(
            @"^" + Regex.Escape(FileNamePrefix) + @"(?<version>\d+(\.\d+){1,3})\.msi$",
            RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

        private readonly VelverenLogger _logger;
        private readonly string _rootPath;

        public SelfUpdateInstallerCache(VelverenLogger logger)
            : this(logger, ResolveDefaultRoot(logger))
        {
        }

        /// <summary>Test seam: use an explicit cache root.</summary>
        internal SelfUpdateInstallerCache(VelverenLogger logger, string rootPath)
        {
            _logger = logger;
            _rootPath = rootPath;
        }

        /// <summary>
        /// Folder downloaded installers are cached in, <c>{install dir}\SelfUpdate</c>,
        /// with one subfolder per product code.
        /// </summary>
        public string RootPath => _rootPath;

        /// <summary>
        /// A fresh path in the staging folder to download a release installer into.
        /// </summary>
        public string GetStagingPath(string releaseType)
        {
            // The ACL is reapplied on every call, so a root folder created earlier without it is
            // also restricted.
            EnsureProtectedFolder(_rootPath);
            var stagingFolder = Path.Combine(_rootPath, StagingFolderName);
            Directory.CreateDirectory(stagingFolder);
            // Only letters and digits are kept, so the release type cannot add path separators or
            // dots. An input made only of symbols yields an empty prefix, e.g. "-{guid}.msi".
            var safeReleaseType = string.IsNullOrWhiteSpace(releaseType)
                ? "release"
                : new string(releaseType.Where(char.IsLetterOrDigit).ToArray());
            // The N-format GUID makes each staging path new, so concurrent downloads never share a
            // file.
            return Path.Combine(stagingFolder, $"{safeReleaseType}-{Guid.NewGuid():N}.msi");
        }

        /// <summary>
        /// True when a staged installer can be written under the cache, i.e. the cache is usable.
        /// </summary>
        public bool TryGetStagingPath(string releaseType, out string stagingPath)
        {
            stagingPath = null;
            try
            {
                var candidate = GetStagingPath(releaseType);
                // A probe file is created and deleted to prove the folder is writable. The
                // returned path does not exist afterwards.
                using (File.Create(candidate))
                {
                }
                File.Delete(candidate);
                stagingPath = candidate;
                return true;
            }
            catch (Exception ex)
            {
                _logger?.LogDebug(
                    $"The self-update installer cache {_rootPath} is not writable: {ex.Message}");
                return false;
            }
        }

        /// <summary>
        /// Moves a staged installer into the cache as <c>{productCode}\{file}</c>, replacing
        /// an existing copy of the same version. Returns the cached path.
        /// </summary>
        public string Promote(string stagedPath)
        {
            string productCode;
            string productVersion;
            // ProductCode and ProductVersion are read from the installer itself, not from the file
            // name, and the file is closed before it is moved.
            using (var msi = new MsiReader.MsiFile(stagedPath))
            {
                productCode = msi.ProductCode;
                productVersion = msi.ProductVersion;
            }

            if (!Guid.TryParse(productCode, out var productCodeGuid))
            {
                throw new InvalidDataException($"The downloaded installer has an invalid ProductCode '{productCode}'.");
            }

            if (!Version.TryParse(productVersion, out var version))
            {
                throw new InvalidDataException($"The downloaded installer has an invalid ProductVersion '{productVersion}'.");
            }

            // The braced form is upper-cased, e.g. {1A2B...}, so every casing of the same product
            // code maps to one folder.
            var productFolder = Path.Combine(_rootPath, productCodeGuid.ToString("B").ToUpperInvariant());
            Directory.CreateDirectory(productFolder);

            // The name is rebuilt from the parsed Version, so the cached name always matches the
            // cleanup pattern. For example, "01.2.3" parses and is named "1.2.3".
            var destinationPath = Path.Combine(productFolder, BuildFileName(version));
            // File.Move fails when the destination exists, so an older copy of the same version is
            // deleted first.
            if (File.Exists(destinationPath))
            {
                File.Delete(destinationPath);
            }

            File.Move(stagedPath, destinationPath);
            _logger?.LogDebug($"Self-update installer cached at {destinationPath}");
            return destinationPath;
        }

        /// <summary>
        /// Best-effort tidy-up.
        ///
        /// Removes files left in <c>staging</c> (anything other than
        /// <paramref name="protectPath"/>), keeps the <see cref="InstallersToKeep"/> newest cached
        /// installers ordered by the version in the file name (never deleting one of
        /// <paramref name="installedVersion"/> or <paramref name="protectPath"/>), and removes
        /// product folders left without installers. Any failure is logged and swallowed.
        /// </summary>
        public void Cleanup(Version installedVersion, string protectPath)
        {
            try
            {
                if (!Directory.Exists(_rootPath))
                {
                    return;
                }

                var stagingPath = Path.Combine(_rootPath, StagingFolderName);
                if (Directory.Exists(stagingPath))
                {
                    // Staging is emptied first. Anything there except the protected path counts as
                    // a leftover download.
                    foreach (var staged in Directory.GetFiles(stagingPath))
                    {
                        if (!PathEquals(staged, protectPath))
                        {
                            TryDelete(staged);
                        }
                    }
                }

                var installers = new List<(string path, Version version)>();
                foreach (var productFolder in Directory.GetDirectories(_rootPath))
                {
                    // Staging sits under the root beside the product folders and is skipped here.
                    if (string.Equals(Path.GetFileName(productFolder), StagingFolderName, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }

                    foreach (var file in Directory.GetFiles(productFolder, "*.msi"))
                    {
                        // Only files matching the naming pattern count. Other .msi files are never
                        // deleted, and their presence keeps their folder.
                        var version = TryParseVersionFromFileName(Path.GetFileName(file));
                        if (version != null)
                        {
                            installers.Add((file, version));
                        }
                    }
                }

                foreach (var path in SelectInstallersToDelete(installers, InstallersToKeep, installedVersion, protectPath))
                {
                    TryDelete(path);
                }

                foreach (var productFolder in Directory.GetDirectories(_rootPath))
                {
                    if (string.Equals(Path.GetFileName(productFolder), StagingFolderName, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }

                    // This runs after the deletions, so it also catches folders emptied just now.
                    // A folder still holding any .msi, even an unparsed one, is kept.
                    if (!Directory.EnumerateFiles(productFolder, "*.msi").Any())
                    {
                        try
                        {
                            Directory.Delete(productFolder, recursive: true);
                        }
                        catch (Exception ex)
                        {
                            _logger?.LogDebug($"Unable to delete installer folder {productFolder}: {ex.Message}");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while cleaning up the self-update installer cache", ex);
            }
        }

        /// <summary>
        /// Installer paths to delete, newest version first. The <paramref name="keep"/> newest are always kept, as is
        /// any installer whose version equals <paramref name="protectVersion"/> and the installer at
        /// <paramref name="protectPath"/>.
        /// </summary>
        public static IReadOnlyList<string> SelectInstallersToDelete(
            IEnumerable<(string path, Version version)> installers,
            int keep,
            Version protectVersion,
            string protectPath)
        {
            if (installers == null)
            {
                return new List<string>();
            }

            // The keep count is applied before the protection filter, so protected installers
            // beyond the newest count are spared without counting toward it. For example, versions
            // 5,4,3,2,1 with keep 3 and protectVersion 2 delete only 1.
            return installers
                .Where(i => i.path != null && i.version != null)
                .OrderByDescending(i => i.version)
                .Skip(Math.Max(0, keep))
                .Where(i => (protectVersion == null || i.version != protectVersion) && !PathEquals(i.path, protectPath))
                .Select(i => i.path)
                .ToList();
        }

        public static string BuildFileName(Version version) => $"{FileNamePrefix}{version}.msi";

        /// <summary>Version from a <c>rallatix-publishing-service.{version}.msi</c> file name, else null.</summary>
        public static Version TryParseVersionFromFileName(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return null;
            }

            var match = _fileNamePattern.Match(fileName);
            // The regex accepts 2 to 4 parts, which Version.TryParse also accepts. The TryParse
            // still returns null for a part that overflows an int.
            return match.Success && Version.TryParse(match.Groups["version"].Value, out var version)
                ? version
                : null;
        }

        private static string ResolveDefaultRoot(VelverenLogger logger)
        {
            var installDirectory = FileSystem.GetInstallDirectory();
            // A missing install directory falls back to temp with a warning, so the cache still
            // works, though outside the install tree.
            if (string.IsNullOrWhiteSpace(installDirectory) || !Directory.Exists(installDirectory))
            {
                // If the install directory cannot be resolved, fall back to the temp folder and say so.
                var fallback = FileSystem.GetSystemTempFolder();
                logger?.LogWarning(
                    $"The install directory could not be resolved, caching the self-update installer under {fallback}");
                installDirectory = fallback;
            }

            return Path.Combine(installDirectory, CacheFolderName);
        }

        /// <summary>
        /// Creates <paramref name="path"/> and gives it an ACL, with inheritance cut, that only
        /// SYSTEM, Administrators and the current identity can access. Best effort: a failure to
        /// set the ACL is logged.
        /// </summary>
        private void EnsureProtectedFolder(string path)
        {
            Directory.CreateDirectory(path);

            try
            {
                new DirectoryInfo(path).SetAccessControl(BuildProtectedSecurity());
            }
            catch (Exception ex)
            {
                _logger?.LogWarning(
                    $"Unable to restrict access to the self-update installer cache {path}: {ex.Message}");
            }
        }

        private static DirectorySecurity BuildProtectedSecurity()
        {
            var security = new DirectorySecurity();
            // Inheritance is cut and inherited rules are dropped. Only the explicit rules below
            // apply to the folder.
            security.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);

            var local_system = new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null);
            GrantFullControl(security, local_system);
            GrantFullControl(security, new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null));

            // The identity running this process keeps access as well.
            using (var identity = WindowsIdentity.GetCurrent())
            {
                var self = identity?.User;
                // SYSTEM already has a rule, so the running identity is added only when it is
                // another account.
                if (self != null && !self.Equals(local_system))
                {
                    GrantFullControl(security, self);
                }
            }

            return security;
        }

        private static void GrantFullControl(DirectorySecurity security, SecurityIdentifier identity)
        {
            // The container and object inherit flags pass these rights to the staging and product
            // folders and to the installers inside.
            security.AddAccessRule(new FileSystemAccessRule(
                identity,
                FileSystemRights.FullControl,
                InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                PropagationFlags.None,
                AccessControlType.Allow));
        }

        private void TryDelete(string path)
        {
            try
            {
                File.Delete(path);
                _logger?.LogDebug($"Deleted cached self-update installer {path}");
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"Unable to delete cached self-update installer {path}: {ex.Message}");
            }
        }

        private static bool PathEquals(string left, string right)
        {
            // An empty or null path never equals anything, so a missing protectPath protects
            // nothing.
            if (string.IsNullOrEmpty(left) || string.IsNullOrEmpty(right))
            {
                return false;
            }

            try
            {
                // Full paths are compared without regard to case, since Windows paths are
                // case-insensitive. Relative forms and ".." segments resolve to the same file.
                return string.Equals(Path.GetFullPath(left), Path.GetFullPath(right), StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                // If a path cannot be normalised, the raw strings are compared instead of
                // throwing, so cleanup keeps going.
                return string.Equals(left, right, StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
