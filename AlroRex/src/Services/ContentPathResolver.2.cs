using System;
using System.Collections.Generic;
using System.IO;
using System.Security;

namespace AlroRex.Services
{
    /// <summary>
    /// Resolves where imported additional content (PostInstall/PreInstall/PreDetection/PostDetection
    /// scripts and files) lives on disk.
    ///
    /// By default content is stored under an <c>AdditionalContent</c> folder next to the running
    /// binaries (the folder the service installs into). An administrator can instead supply a
    /// configurable root path, which is validated before use.
    ///
    /// Paths are stored in the configuration database in a form that is stable against a change of
    /// the content root: <see cref="Tokenize"/> replaces the effective root with the
    /// <c>{AdditionalContentRoot}</c> token and <see cref="Resolve"/> expands the token back against
    /// the currently effective root. Other stored absolute paths are kept as stored;
    /// <see cref="Resolve"/> simply expands whatever was saved.
    /// </summary>
    public static class ContentPathResolver
    {
        /// <summary>
        /// Token for the content-root folder, used at the start of a stored path.
        /// </summary>
        public const string AdditionalContentRootToken = "{AdditionalContentRoot}";

        /// <summary>Folder name used when no root path is configured.</summary>
        private const string _defaultRootFolderName = "AdditionalContent";

        /// <summary>
        /// Provider for the discovered install directory. Defaults to
        /// <see cref="CylaTra.FileSystem.GetInstallDirectory"/>; setting <c>null</c>
        /// restores the default.
        /// </summary>
        internal static Func<string> InstallDirectoryProvider
        {
            get { return _installDirectoryProvider; }
            // Assigning null restores the default provider, so the field is never null.
            set { _installDirectoryProvider = value ?? CylaTra.FileSystem.GetInstallDirectory; }
        }

        /// <summary>
        /// Gets the default content root: the <c>AdditionalContent</c> folder next to the installed
        /// binaries.
        /// </summary>
        /// <returns>The default additional content root path.</returns>
        public static string GetDefaultRootPath()
        {
            string installDirectory = SafeInstallDirectory();
            if (string.IsNullOrWhiteSpace(installDirectory))
            {
                // Falls back to the folder of this assembly when the install directory cannot be
                // found.
                installDirectory = Path.GetDirectoryName(typeof(ContentPathResolver).Assembly.Location);
            }

            return Path.Combine(installDirectory, _defaultRootFolderName);
        }

        /// <summary>
        /// Queries the install-directory provider, treating inaccessibility the same as an unknown
        /// install directory.
        /// </summary>
        private static string SafeInstallDirectory()
        {
            try
            {
                // Only security, access and IO errors count as an unknown directory; other
                // exceptions propagate.
                return _installDirectoryProvider();
            }
            catch (Exception ex) when (ex is SecurityException || ex is UnauthorizedAccessException
                || ex is IOException)
            {
                return null;
            }
        }

        /// <summary>
        /// Gets whether a stored path is expressed relative to the additional-content root.
        /// </summary>
        /// <param name="storedValue">The path as saved in the configuration database.</param>
        /// <returns><c>true</c> when the stored path starts with the root token.</returns>
        public static bool IsRootRelativeToken(string storedValue)
        {
            return !string.IsNullOrWhiteSpace(storedValue) &&
                   storedValue.Trim().StartsWith(AdditionalContentRootToken, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Resolves the effective content root: the configured path when set, otherwise the default.
        /// </summary>
        /// <param name="configuredRoot">The configured root path, or <c>null</c> when not configured.</param>
        /// <returns>The effective content root path.</returns>
        public static string ResolveRoot(string configuredRoot)
        {
            string root = string.IsNullOrWhiteSpace(configuredRoot)
                ? GetDefaultRootPath()
                : configuredRoot;

            // The default root is validated as well, so a bad default throws here like a bad
            // configured value.
            return ValidateAdditionalContentRoot(root);
        }

        /// <summary>
        /// Validates an administrator-configured additional-content root. It must be an absolute
        /// local directory path that is not a volume root, not an existing file, not in a protected
        /// system location and not reached through a reparse point.
        /// </summary>
        /// <param name="root">The root to validate.</param>
        /// <returns>The canonical root path without trailing separators.</returns>
        public static string ValidateAdditionalContentRoot(string root)
        {
            if (string.IsNullOrWhiteSpace(root))
            {
                throw new ArgumentException("An Additional Content folder must be supplied.", nameof(root));
            }

            // Environment variables are expanded before any check, so every rule applies to the
            // expanded path, not the typed text.
            string expanded = Environment.ExpandEnvironmentVariables(root.Trim());

            // Checked before IsPathRooted, which would accept a UNC path as rooted.
            if (IsUncOrDevicePath(expanded))
            {
                throw new ArgumentException(
                    "The Additional Content folder must be a local path. UNC and device paths are not allowed.",
                    nameof(root));
            }

            // Rejects "folder" (not rooted) as well as "C:" and "C:folder", which are rooted but
            // depend on that drive's current directory.
            if (!Path.IsPathRooted(expanded) || IsDriveRelativePath(expanded))
            {
                throw new ArgumentException("The Additional Content folder must be an absolute local path.", nameof(root));
            }

            string fullPath;
            try
            {
                // Trailing separators are trimmed so "D:\Content\" and "D:\Content" compare equal
                // in the checks below.
                fullPath = TrimTrailingDirectorySeparators(Path.GetFullPath(expanded));
            }
            catch (Exception ex) when (ex is ArgumentException || ex is NotSupportedException
                || ex is PathTooLongException)
            {
                throw new ArgumentException(
                    "The Additional Content folder is not a valid local path: " + ex.Message,
                    nameof(root),
                    ex);
            }

            // Checked on the canonical form, so "D:\" (trimmed to "D:") is rejected.
            if (IsVolumeRoot(fullPath))
            {
                throw new ArgumentException("The Additional Content folder cannot be the root of a volume.", nameof(root));
            }

            if (File.Exists(fullPath))
            {
                throw new ArgumentException(
                    "The Additional Content folder must be a directory path, not an existing file.",
                    nameof(root));
            }

            // The system location check runs before the reparse check, so a protected path is
            // reported as protected first.
            RejectSystemLocation(fullPath, nameof(root));
            RejectExistingReparsePoint(fullPath, nameof(root));

            return fullPath;
        }

        /// <summary>
        /// Returns <c>true</c> for drive-relative paths such as <c>C:</c> or <c>C:folder</c>.
        /// </summary>
        private static bool IsDriveRelativePath(string path)
        {
            // "C:" has length 2; "C:x" has a non-separator at index 2; "C:\x" passes as fully
            // rooted.
            return path.Length >= 2
                && path[1] == Path.VolumeSeparatorChar
                && (path.Length == 2
                    || (path[2] != Path.DirectorySeparatorChar && path[2] != Path.AltDirectorySeparatorChar));
        }

        private static bool IsVolumeRoot(string fullPath)
        {
            string pathRoot = Path.GetPathRoot(fullPath);
            return !string.IsNullOrWhiteSpace(pathRoot)
                && string.Equals(TrimTrailingDirectorySeparators(pathRoot), fullPath, StringComparison.OrdinalIgnoreCase);
        }

        private static string TrimTrailingDirectorySeparators(string path)
        {
            string trimmed = path.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            // A path made only of separators is returned unchanged rather than as an empty string.
            return string.IsNullOrEmpty(trimmed) ? path : trimmed;
        }

        /// <summary>
        /// Rejects a root that is at or under a protected system location. The built-in default
        /// root is always permitted.
        /// </summary>
        private static void RejectSystemLocation(string fullPath, string parameterName)
        {
            // The built-in default root is always permitted.
            if (string.Equals(fullPath, TryCanonicalize(GetDefaultRootPath()), StringComparison.OrdinalIgnoreCase))
            {
                return;
            }

            foreach (DeniedSystemRoot denied in GetDeniedSystemRoots())
            {
                // Locations the environment cannot supply, such as an unset variable, are skipped.
                if (string.IsNullOrWhiteSpace(denied.Path))
                {
                    continue;
                }

                string deniedFull = TryCanonicalize(denied.Path);
                if (deniedFull == null)
                {
                    continue;
                }

                // Every entry returned today sets IncludeChildren, so each denied location blocks
                // its whole subtree.
                bool blocked = denied.IncludeChildren
                    ? IsSameOrUnder(fullPath, deniedFull)
                    : string.Equals(fullPath, deniedFull, StringComparison.OrdinalIgnoreCase);

                if (blocked)
                {
                    throw new ArgumentException(
                        "The Additional Content folder '" + fullPath +
                        "' is in a protected system location and cannot be used.",
                        parameterName);
                }
            }
        }

        /// <summary>
        /// Walks each existing component of the path and fails on the first reparse point.
        /// </summary>
        private static void RejectExistingReparsePoint(string fullPath, string parameterName)
        {
            // A root that does not exist yet is checked from its parent upward, so the folder can
            // still be created later.
            string current = Directory.Exists(fullPath)
                ? fullPath
                : Directory.GetParent(fullPath)?.FullName;

            while (!string.IsNullOrWhiteSpace(current))
            {
                // Components that do not exist yet are skipped, but walking continues up to the
                // volume root.
                if (Directory.Exists(current))
                {
                    FileAttributes attributes = new DirectoryInfo(current).Attributes;
                    if ((attributes & FileAttributes.ReparsePoint) == FileAttributes.ReparsePoint)
                    {
                        throw new ArgumentException(
                            "The Additional Content folder '" + fullPath +
                            "' cannot use reparse point '" + current + "'.",
                            parameterName);
                    }
                }

                DirectoryInfo parent = Directory.GetParent(current);
                if (parent == null)
                {
                    break;
                }

                current = parent.FullName;
            }
        }

        /// <summary>
        /// Resolves a stored value into a concrete absolute path.
        /// Values starting with <see cref="AdditionalContentRootToken"/> are expanded against
        /// <paramref name="effectiveRoot"/>; all other values are only environment-expanded.
        /// </summary>
        /// <param name="effectiveRoot">The currently effective content root.</param>
        /// <param name="storedValue">The path as stored in the configuration database.</param>
        /// <returns>The resolved absolute path.</returns>
        public static string Resolve(string effectiveRoot, string storedValue)
        {
            if (string.IsNullOrWhiteSpace(storedValue))
            {
                return storedValue;
            }

            string value = storedValue.Trim();

            // Matched case-insensitively, so "{additionalcontentroot}" expands as well.
            if (value.StartsWith(AdditionalContentRootToken, StringComparison.OrdinalIgnoreCase))
            {
                // Leading separators are dropped so Path.Combine does not treat the suffix as
                // rooted and discard the root.
                string suffix = value.Substring(AdditionalContentRootToken.Length)
                    .TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

                // An empty effective root falls back to the validated default root.
                string root = string.IsNullOrWhiteSpace(effectiveRoot)
                    ? ResolveRoot(null)
                    : effectiveRoot;

                string combined = string.IsNullOrEmpty(suffix)
                    ? root
                    : Path.Combine(root, suffix);

                // Expansion happens after combining, so variables in the suffix or in the root are
                // expanded too.
                return Environment.ExpandEnvironmentVariables(combined);
            }

            return Environment.ExpandEnvironmentVariables(value);
        }

        /// <summary>
        /// Determines whether a resolved additional-content path is confined to the additional
        /// content root.
        ///
        /// This rejects an absolute path pointing elsewhere, relative escapes via <c>..</c>,
        /// network (UNC) and device paths, and junction/symlink traversal that maps a path
        /// textually inside the root back out of it.
        /// </summary>
        /// <param name="effectiveRoot">The effective additional-content root; a path equal to or beneath it is accepted.</param>
        /// <param name="resolvedPath">The path to check; <c>null</c>/empty is rejected.</param>
        /// <param name="confinedPath">Receives the canonical path when the check passes.</param>
        /// <param name="reason">Receives the rejection reason when the check fails.</param>
        /// <returns><c>true</c> when the path is confined to the root.</returns>
        public static bool TryConfineToRoot(string effectiveRoot, string resolvedPath, out string confinedPath, out string reason)
        {
            // Discards the flag that tells external paths apart from other rejections.
            return TryConfineToRoot(effectiveRoot, resolvedPath, out confinedPath, out reason, out _);
        }

        /// <summary>
        /// Variant of <see cref="TryConfineToRoot(string,string,out string,out string)"/> (same rules)
        /// that additionally reports whether the path was rejected because it leads outside the
        /// root (including UNC and device paths), rather than for another reason.
        /// </summary>
        public static bool TryConfineToRoot(string effectiveRoot, string resolvedPath, out string confinedPath, out string reason, out bool isExternalPath)
        {
            confinedPath = null;
            reason = null;
            isExternalPath = false;

            if (string.IsNullOrWhiteSpace(resolvedPath))
            {
                reason = "No path was supplied.";
                return false;
            }

            string root = string.IsNullOrWhiteSpace(effectiveRoot)
                ? ResolveRoot(null)
                : effectiveRoot;

            string trimmed = resolvedPath.Trim();

            // Relative ".." segments are rejected outright, before any path canonicalization (which
            // would silently resolve them away rather than surfacing the traversal attempt).
            if (HasParentSegment(trimmed))
            {
                reason = "Paths containing '..' are not allowed.";
                return false;
            }

            string fullRoot;
            string fullPath;
            try
            {
                // The root is canonicalized the same way as the path, so both sides compare in the
                // same form.
                fullRoot = Path.GetFullPath(Environment.ExpandEnvironmentVariables(root))
                    .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                // The path is not environment-expanded here; callers pass values already returned
                // by Resolve.
                fullPath = Path.GetFullPath(trimmed)
                    .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            }
            catch (Exception ex)
            {
                reason = $"The path is not a valid path: {ex.Message}";
                return false;
            }

            // Device/UNC namespaces can never map under a local root and are refused explicitly.
            if (IsUncOrDevicePath(trimmed) && !IsUncOrDevicePath(fullRoot))
            {
                reason = "Network (UNC) and device paths are not allowed.";
                isExternalPath = true;
                return false;
            }

            // Pure string containment first (case-insensitive, as on NTFS), requiring a separator
            // after the root so a sibling with a shared prefix (root "C:\Same" vs "C:\Samey\x")
            // is not mistaken for a child of the root.
            bool underRoot = string.Equals(fullPath, fullRoot, StringComparison.OrdinalIgnoreCase)
                || fullPath.StartsWith(fullRoot + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase);

            if (!underRoot)
            {
                reason = "The path is outside the Additional Content folder.";
                isExternalPath = true;
                return false;
            }

            // Containment by string is not confinement: every existing component under the root
            // must be a real directory, not a junction/symlink pointing elsewhere.
            if (!string.Equals(fullPath, fullRoot, StringComparison.OrdinalIgnoreCase) && TraversesReparsePoint(fullRoot, fullPath))
            {
                reason = "The path passes through a junction or symbolic link.";
                return false;
            }

            confinedPath = fullPath;
            return true;
        }

        /// <summary>
        /// Returns <c>true</c> when any path segment is a ".." parent reference.
        /// Such segments are never legitimate inside an additional-content path and would otherwise
        /// be normalized away by path canonicalization before containment could be checked.
        /// </summary>
        private static bool HasParentSegment(string path)
        {
            foreach (string segment in path.Split(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            {
                // Segments are trimmed, so ".. " also counts as a parent reference.
                if (segment.Trim() == "..")
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns <c>true</c> for UNC (<c>\\server\share</c>) and device/namespace
        /// (<c>\\?\</c>, <c>\\.\</c>) paths, which cannot be confined to a local root by string checks alone.
        /// </summary>
        private static bool IsUncOrDevicePath(string path)
        {
            // Forward-slash forms are checked too, because Windows treats "//server" like
            // "\\server".
            return path.StartsWith(@"\\", StringComparison.Ordinal) || path.StartsWith(@"//", StringComparison.Ordinal);
        }

        /// <summary>
        /// Walks each component of the target below the root and reports whether any of them is a
        /// reparse point (junction or symbolic link). Stops at the first non-existent component, since
        /// nothing beneath it could be a reparse point yet.
        /// </summary>
        private static bool TraversesReparsePoint(string fullRoot, string fullPath)
        {
            string walked = fullRoot;
            // Safe only because the caller has checked that fullPath starts with fullRoot; the
            // remainder is then split on the primary separator only.
            string[] segments = fullPath.Substring(fullRoot.Length)
                .Split(new[] { Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);

            foreach (string segment in segments)
            {
                walked = Path.Combine(walked, segment);

                FileAttributes attributes;
                try
                {
                    attributes = File.GetAttributes(walked);
                }
                catch (FileNotFoundException)
                {
                    // A missing component ends the walk as not traversing; nothing below it can
                    // exist yet.
                    return false;
                }
                catch (DirectoryNotFoundException)
                {
                    return false;
                }
                catch (Exception)
                {
                    // Unreadable component: fail closed rather than wave the path through.
                    return true;
                }

                if ((attributes & FileAttributes.ReparsePoint) == FileAttributes.ReparsePoint)
                {
                    return true;
                }
            }

            return false;
        }

        private static IEnumerable<DeniedSystemRoot> GetDeniedSystemRoots()
        {
            // WINDIR and SystemRoot usually match; both are listed so the block holds when only
            // one is set.
            yield return new DeniedSystemRoot(Environment.GetEnvironmentVariable("WINDIR"), includeChildren: true);
            yield return new DeniedSystemRoot(Environment.GetEnvironmentVariable("SystemRoot"), includeChildren: true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), includeChildren: true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), includeChildren: true);

            // The entire user-profile hive on the drive, not just the single account running the service.
            yield return new DeniedSystemRoot(GetUserProfilesRoot(), includeChildren: true);

            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu), includeChildren: true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup), includeChildren: true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), includeChildren: true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.Startup), includeChildren: true);
            string commonAppData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            // Only the Microsoft subfolder of common app data is denied, not the whole folder.
            yield return new DeniedSystemRoot(
                string.IsNullOrWhiteSpace(commonAppData) ? null : Path.Combine(commonAppData, "Microsoft"),
                includeChildren: true);
            // Blocks the install folder and everything under it, except the default root allowed
            // in RejectSystemLocation.
            yield return new DeniedSystemRoot(SafeInstallDirectory(), includeChildren: true);
        }

        /// <summary>
        /// Parent of the running account's profile folder — under the default
        /// <c>C:\Users</c> layout this is the whole user-profile hive on the drive.
        /// </summary>
        private static string GetUserProfilesRoot()
        {
            string userProfile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            if (string.IsNullOrWhiteSpace(userProfile))
            {
                return null;
            }

            // Depends on the layout: a profile stored elsewhere yields that folder's parent
            // instead.
            return Directory.GetParent(userProfile)?.FullName;
        }

        private static string TryCanonicalize(string path)
        {
            try
            {
                // Any failure gives null, and callers skip that entry instead of failing.
                return TrimTrailingDirectorySeparators(Path.GetFullPath(Environment.ExpandEnvironmentVariables(path)));
            }
            catch
            {
                return null;
            }
        }

        private static bool IsSameOrUnder(string candidate, string root)
        {
            if (string.Equals(candidate, root, StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            // Requiring a directory separator keeps a sibling with a shared prefix from matching.
            return candidate.StartsWith(root + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Tokenizes an absolute resolved path back into the <c>{AdditionalContentRoot}\...</c>
        /// stored form when the path resolves inside <paramref name="effectiveRoot"/>.
        /// A path exactly equal to the root is stored as the bare token.
        /// Paths outside the root are returned unchanged.
        /// </summary>
        /// <param name="effectiveRoot">The effective content root; a path inside it is tokenized.</param>
        /// <param name="absolutePath">The absolute resolved path to convert; empty/null is returned unchanged.</param>
        /// <returns>The <c>{AdditionalContentRoot}\...</c> stored form, or the original path when outside the root.</returns>
        public static string Tokenize(string effectiveRoot, string absolutePath)
        {
            // An empty root means there is nothing to tokenize against, so the path is stored as
            // given.
            if (string.IsNullOrWhiteSpace(absolutePath) || string.IsNullOrWhiteSpace(effectiveRoot))
            {
                return absolutePath;
            }

            string root;
            string candidate;
            try
            {
                root = Path.GetFullPath(Environment.ExpandEnvironmentVariables(effectiveRoot))
                    .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                // The candidate keeps any trailing separator, so "D:\Content\" against root
                // "D:\Content" falls through to the prefix branch.
                candidate = Path.GetFullPath(Environment.ExpandEnvironmentVariables(absolutePath.Trim()));
            }
            catch (Exception)
            {
                // An unparsable path is stored unchanged rather than rejected.
                return absolutePath;
            }

            if (string.Equals(candidate, root, StringComparison.OrdinalIgnoreCase))
            {
                return AdditionalContentRootToken;
            }

            string rootWithSep = root + Path.DirectorySeparatorChar;
            if (candidate.StartsWith(rootWithSep, StringComparison.OrdinalIgnoreCase))
            {
                string suffix = candidate.Substring(root.Length)
                    .TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

                // Example: root "D:\Content" and "D:\Content\Scripts\a.ps1" give
                // "{AdditionalContentRoot}\Scripts\a.ps1".
                return AdditionalContentRootToken + Path.DirectorySeparatorChar + suffix;
            }

            // The original text is returned, not the canonical form, so paths outside the root
            // keep their environment variables.
            return absolutePath;
        }

        /// <summary>
        /// Declared after the members but still initialized before first use, as a static field
        /// initializer.
        /// </summary>
        private static Func<string> _installDirectoryProvider = CylaTra.FileSystem.GetInstallDirectory;

        /// <summary>
        /// One directory that an administrator-configured additional-content root may not
        /// be. <see cref="IncludeChildren"/> closes the whole subtree under the location;
        /// otherwise only the exact location is denied.
        /// </summary>
        private sealed class DeniedSystemRoot
        {
            public DeniedSystemRoot(string path, bool includeChildren)
            {
                Path = path;
                IncludeChildren = includeChildren;
            }

            public string Path { get; }

            public bool IncludeChildren { get; }
        }
    }
}
