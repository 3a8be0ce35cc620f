/*
 * Turns configured content roots and stored descriptor paths into canonical absolute paths and
 * checks them against a folder policy. ResolveRoot and ResolveStagedContentRoot pick the
 * configured value or a default and pass it to ValidateContentRoot. That method expands
 * environment variables, rejects UNC, device, relative, drive-relative, volume-root,
 * existing-file, protected-system and reparse-point locations, and returns the trimmed full path.
 * The ForRead variants keep only the device and absolute-path checks, so UNC roots pass there.
 * Resolve and Tokenize convert between the {AdditionalContentRoot} token form and absolute paths,
 * and TryConfineToRoot checks that a path stays at or under the effective root. The only shared
 * state is the install-directory provider, which feeds both the default root and the denied-roots
 * list.
 */
using CylaTra;
using System;
using System.Collections.Generic;
using System.IO;

namespace AlroRex.Services
{
    /// <summary>
    /// Resolves the effective Additional Content / Staged Content root and the
    /// {AdditionalContentRoot} tokens a content descriptor may store in its path properties.
    /// A descriptor holds either an absolute path, or a root-relative path beginning with the
    /// {AdditionalContentRoot} token that resolves against the effective Additional Content root.
    /// The validation hooks enforce containment under the Additional Content root and reject
    /// network (UNC) paths.
    /// </summary>
    public static class ContentPathResolver
    {
        /// <summary>
        /// Matched case-insensitively at the start of the trimmed value by IsRootRelativeToken and
        /// Resolve, and emitted by Tokenize, so the stored form round-trips between the two.
        /// </summary>
        public const string AdditionalContentRootToken = "{AdditionalContentRoot}";

        /// <summary>
        /// Appended by PolicyViolation to every policy message; the compliance reporter searches
        /// for it so the reference is not added twice.
        /// </summary>
        public const string ContentRepositoryPathsDocumentationUrl =
            "https://rallatix.example/ui-doc-content-repository-paths";

        /// <summary>
        /// Read by GetDefaultRootPath and by the denied-roots list, so replacing it through
        /// InstallDirectoryProvider changes both the default root and the install-directory
        /// exemption check.
        /// </summary>
        private static Func<string> _installDirectoryProvider = FileSystem.GetInstallDirectory;

        private const string _defaultRootFolderName = "AdditionalContent";
        private const string AdditionalContentDisplayName = "Additional Content";
        private const string StagedContentDisplayName = "Staged Content";

        /// <summary>Internal test seam for the install-directory lookup used by the default root.</summary>
        internal static Func<string> InstallDirectoryProvider
        {
            get { return _installDirectoryProvider; }
            // Assigning null restores the default lookup, so the field is never null and
            // SafeInstallDirectory can invoke it without a check.
            set { _installDirectoryProvider = value ?? (Func<string>)FileSystem.GetInstallDirectory; }
        }

        /// <summary>The default root is a folder named AdditionalContent under the install root.</summary>
        public static string GetDefaultRootPath()
        {
            string installDir = SafeInstallDirectory();
            // A null or whitespace result, including the null SafeInstallDirectory returns after a
            // caught exception, falls back to the folder holding this assembly.
            if (string.IsNullOrWhiteSpace(installDir))
            {
                installDir = Path.GetDirectoryName(typeof(ContentPathResolver).Assembly.Location);
            }
            // For example, an install directory of C:\App gives C:\App\AdditionalContent; the
            // folder is not created here.
            return Path.Combine(installDir, _defaultRootFolderName);
        }

        /// <summary>
        /// Only security, access and I/O exceptions become null; any other exception from the
        /// provider propagates to the caller.
        /// </summary>
        private static string SafeInstallDirectory()
        {
            try
            {
                return _installDirectoryProvider();
            }
            catch (System.Security.SecurityException)
            {
                return null;
            }
            catch (System.UnauthorizedAccessException)
            {
                return null;
            }
            catch (IOException)
            {
                return null;
            }
        }

        public static bool IsRootRelativeToken(string storedValue)
        {
            // The value is trimmed first, so leading whitespace is ignored; "
            // {additionalcontentroot}\pkg" counts as root-relative.
            return !string.IsNullOrWhiteSpace(storedValue) &&
                   storedValue.Trim().StartsWith(AdditionalContentRootToken, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns true when the configured root is a network (UNC) path, which the content repository
        /// root must never be.
        /// </summary>
        public static bool IsUncRoot(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return false;
            }
            // Expanding first catches an environment variable whose value is a network path.
            string expanded = Environment.ExpandEnvironmentVariables(path.Trim());
            // IsUncPath excludes the \\?\ and \\.\ prefixes, so the device forms that wrap a UNC
            // share are tested separately: \\?\UNC\server\share is true, \\?\C:\data is false.
            return IsUncPath(expanded) || IsUncDevicePath(expanded);
        }

        private static bool IsUncDevicePath(string path)
        {
            return path.StartsWith(@"\\?\UNC\", StringComparison.OrdinalIgnoreCase)
                || path.StartsWith(@"\\.\UNC\", StringComparison.OrdinalIgnoreCase)
                || path.StartsWith(@"//?/UNC/", StringComparison.OrdinalIgnoreCase)
                || path.StartsWith(@"//./UNC/", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The effective Additional Content root: the configured path when set, otherwise the
        /// default install-relative folder.
        /// </summary>
        public static string ResolveRoot(string configuredRoot)
        {
            // A whitespace-only configured value is treated as unset; the default path then goes
            // through the same validation and can still throw.
            string root = string.IsNullOrWhiteSpace(configuredRoot)
                ? GetDefaultRootPath()
                : configuredRoot;

            return ValidateAdditionalContentRoot(root);
        }

        /// <summary>
        /// The effective Staged Content root: the configured path when set, otherwise the supplied
        /// <paramref name="defaultRootPath"/>.
        /// </summary>
        public static string ResolveStagedContentRoot(string configuredRoot, string defaultRootPath)
        {
            string root = string.IsNullOrWhiteSpace(configuredRoot)
                ? defaultRootPath
                : configuredRoot;

            // The default path is passed on because RejectSystemLocation exempts exactly that
            // folder from the denied-roots check.
            return ValidateStagedContentRoot(root, defaultRootPath);
        }

        /// <summary>
        /// Best-effort read-only resolution of the configured Staged Content root for the file explorer.
        /// Unlike <see cref="ResolveStagedContentRoot"/>, UNC paths are accepted; only device and
        /// non-absolute paths are rejected.
        /// </summary>
        public static string ResolveStagedContentRootForRead(string configuredRoot, string defaultRootPath)
        {
            return ResolveRootForReadCore(configuredRoot, StagedContentDisplayName, defaultRootPath);
        }

        /// <summary>
        /// Best-effort read-only resolution of the configured Additional Content root for the file
        /// explorer. A missing default folder returns the canonical path without creating it.
        /// </summary>
        public static string ResolveRootForRead(string configuredRoot)
        {
            return ResolveRootForReadCore(configuredRoot, AdditionalContentDisplayName, GetDefaultRootPath());
        }

        private static string ResolveRootForReadCore(
            string configuredRoot,
            string displayName,
            string defaultRootPath)
        {
            // If both the configured value and the default are empty, Trim on the next line throws
            // rather than returning a path.
            string root = string.IsNullOrWhiteSpace(configuredRoot)
                ? defaultRootPath
                : configuredRoot;

            string expanded = Environment.ExpandEnvironmentVariables(root.Trim());
            if (IsDevicePath(expanded))
            {
                throw new ArgumentException(
                    "The " + displayName + " folder must be a local or UNC path. Device paths are not allowed.",
                    nameof(configuredRoot));
            }

            // IsPathRooted accepts "C:data", so IsDriveRelativePath is needed to reject it;
            // "C:\data" passes both checks.
            if (!Path.IsPathRooted(expanded) || IsDriveRelativePath(expanded))
            {
                throw new ArgumentException(
                    "The " + displayName + " folder must be an absolute local or UNC path.",
                    nameof(configuredRoot));
            }

            try
            {
                // Canonicalizing collapses "." segments and trailing separators, so "C:\a\.\b\" is
                // returned as "C:\a\b".
                return TrimTrailingDirectorySeparators(Path.GetFullPath(expanded));
            }
            catch (Exception ex) when (
                ex is ArgumentException ||
                ex is NotSupportedException ||
                ex is PathTooLongException)
            {
                throw new ArgumentException(
                    "The " + displayName + " folder is not a valid local or UNC path: " + ex.Message,
                    nameof(configuredRoot),
                    ex);
            }
        }

        /// <summary>
        /// The Additional Content root must be local storage. It cannot be omitted, partial, a UNC or
        /// device path, the volume root, an existing file, a system-owned root or directly a reparse point.
        /// </summary>
        public static string ValidateAdditionalContentRoot(string root)
        {
            return ValidateContentRoot(root, AdditionalContentDisplayName, GetDefaultRootPath());
        }

        /// <summary>Staged Content shares the Additional Content root policy.</summary>
        public static string ValidateStagedContentRoot(string root, string defaultRootPath)
        {
            return ValidateContentRoot(root, StagedContentDisplayName, defaultRootPath);
        }

        /// <summary>
        /// Checks run in order: present, not UNC or device, absolute, canonicalizable, not a volume
        /// root, not an existing file, not a protected location, no reparse point in its ancestry.
        /// Later checks all compare the canonical fullPath, not the raw text.
        /// </summary>
        private static string ValidateContentRoot(string root, string displayName, string defaultRootPath)
        {
            if (string.IsNullOrWhiteSpace(root))
            {
                throw PolicyViolation(
                    "A " + displayName + " folder must be supplied.",
                    "root");
            }

            // Expansion happens before the UNC check so a variable that expands to a share is
            // still rejected.
            string expanded = Environment.ExpandEnvironmentVariables(root.Trim());
            if (IsUncOrDevicePath(expanded))
            {
                throw PolicyViolation(
                    "The " + displayName + " folder must be a local path. UNC and device paths are not allowed.",
                    "root");
            }

            // "C:data" is drive-relative and rejected here even though the platform reports it as
            // rooted.
            if (!Path.IsPathRooted(expanded) || IsDriveRelativePath(expanded))
            {
                throw PolicyViolation(
                    "The " + displayName + " folder must be an absolute local path.",
                    "root");
            }

            string fullPath;
            try
            {
                // Trailing separators are trimmed so string comparisons against denied roots and
                // the volume root line up; "D:\Content\" becomes "D:\Content".
                fullPath = TrimTrailingDirectorySeparators(Path.GetFullPath(expanded));
            }
            catch (Exception ex) when (
                ex is ArgumentException ||
                ex is NotSupportedException ||
                ex is PathTooLongException)
            {
                throw PolicyViolation(
                    "The " + displayName + " folder is not a valid local path: " + ex.Message,
                    "root",
                    ex);
            }

            // Worked case: "C:\" canonicalizes and trims to "C:", whose path root "C:" trims to
            // the same string, so it is rejected.
            if (IsVolumeRoot(fullPath))
            {
                throw PolicyViolation(
                    "The " + displayName + " folder cannot be the root of a volume.",
                    "root");
            }

            // A directory that does not exist yet is accepted; only a path that already names a
            // file fails.
            if (File.Exists(fullPath))
            {
                throw PolicyViolation(
                    "The " + displayName + " folder must be a directory path, not an existing file.",
                    "root");
            }

            // The raw configured string, not a parameter name, is passed here and ends up as the
            // exception's parameter name.
            RejectSystemLocation(fullPath, root, displayName, defaultRootPath);
            // Runs after the system-location check, so a protected folder is reported as protected
            // even when it is also a junction.
            RejectExistingReparsePoint(fullPath, root, displayName);

            return fullPath;
        }

        /// <summary>
        /// Every policy message ends with the documentation reference; the inner exception is
        /// attached only when one is given.
        /// </summary>
        private static ContentRootPolicyException PolicyViolation(string message, string paramName, Exception innerException = null)
        {
            string withLink = message + " More information: " + ContentRepositoryPathsDocumentationUrl;
            return innerException == null
                ? new ContentRootPolicyException(withLink, paramName)
                : new ContentRootPolicyException(withLink, paramName, innerException);
        }

        private static bool IsDriveRelativePath(string path)
        {
            // "C:" and "C:foo" return true, "C:\foo" and "C:/foo" return false; the length test
            // keeps the index reads in range.
            return path.Length >= 2 &&
                   path[1] == Path.VolumeSeparatorChar &&
                   (path.Length == 2 || (path[2] != Path.DirectorySeparatorChar && path[2] != Path.AltDirectorySeparatorChar));
        }

        private static bool IsVolumeRoot(string fullPath)
        {
            // Path.GetPathRoot of "D:\Content" is "D:\", so only a path equal to its own trimmed
            // root matches.
            string root = Path.GetPathRoot(fullPath);
            return !string.IsNullOrWhiteSpace(root) &&
                   string.Equals(
                       TrimTrailingDirectorySeparators(root),
                       fullPath,
                       StringComparison.OrdinalIgnoreCase);
        }

        private static string TrimTrailingDirectorySeparators(string path)
        {
            string root = Path.GetPathRoot(path);
            // Both separator kinds are trimmed, so "C:\data/" and "C:\data\" give the same string.
            string trimmed = path.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

            if (string.IsNullOrEmpty(trimmed))
            {
                // A path made only of separators, such as "\\", would trim to empty, so it is
                // returned unchanged instead.
                return path;
            }

            string trimmedRoot = string.IsNullOrEmpty(root)
                ? null
                : root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

            if (string.Equals(trimmed, trimmedRoot, StringComparison.OrdinalIgnoreCase))
            {
                return trimmed;
            }

            return trimmed;
        }

        private static void RejectSystemLocation(string fullPath, string parameterName, string displayName, string defaultRootPath)
        {
            // The canonical default root returns early, before the install directory entry below
            // it in the denied list can reject it; a default root of C:\App\AdditionalContent is
            // allowed while C:\App\Other is not.
            if (string.Equals(fullPath, TryCanonicalize(defaultRootPath), StringComparison.OrdinalIgnoreCase))
            {
                return;
            }

            foreach (DeniedSystemRoot denied in GetDeniedSystemRoots())
            {
                if (string.IsNullOrWhiteSpace(denied.Path))
                {
                    continue;
                }

                // An entry that cannot be canonicalized is skipped rather than blocking every
                // root.
                string deniedPath = TryCanonicalize(denied.Path);
                if (deniedPath == null)
                {
                    continue;
                }

                // Every entry currently sets IncludeChildren, so each acts as a prefix check
                // covering the folder and everything beneath it.
                bool protectedPath = denied.IncludeChildren
                    ? IsSameOrUnder(fullPath, deniedPath)
                    : string.Equals(fullPath, deniedPath, StringComparison.OrdinalIgnoreCase);

                if (protectedPath)
                {
                    throw PolicyViolation(
                        "The " + displayName + " folder '" + fullPath + "' is in a protected system location and cannot be used.",
                        parameterName);
                }
            }
        }

        /// <summary>
        /// An iterator, so environment variables and folder paths are read afresh on each
        /// enumeration; empty lookups yield entries with a null path, which the caller skips.
        /// </summary>
        private static IEnumerable<DeniedSystemRoot> GetDeniedSystemRoots()
        {
            yield return new DeniedSystemRoot(Environment.GetEnvironmentVariable("WINDIR"), true);
            yield return new DeniedSystemRoot(Environment.GetEnvironmentVariable("SystemRoot"), true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), true);
            // The parent of the current user's profile, for example C:\Users for C:\Users\name, so
            // every profile folder is denied.
            yield return new DeniedSystemRoot(GetUserProfilesRoot(), true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu), true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup), true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), true);
            yield return new DeniedSystemRoot(Environment.GetFolderPath(Environment.SpecialFolder.Startup), true);
            string commonApplicationData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            yield return new DeniedSystemRoot(
                string.IsNullOrWhiteSpace(commonApplicationData)
                    ? null
                    : Path.Combine(commonApplicationData, "Microsoft"),
                true);
            // Denies the install directory and everything under it, which is why the default root
            // needs the exemption above.
            yield return new DeniedSystemRoot(SafeInstallDirectory(), true);
        }

        private static string GetUserProfilesRoot()
        {
            string profile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
            if (string.IsNullOrWhiteSpace(profile))
            {
                return null;
            }

            // A profile at a volume root has no parent, giving null, which the caller skips.
            return Directory.GetParent(profile)?.FullName;
        }

        private static string TryCanonicalize(string path)
        {
            try
            {
                // Any failure, including a null path, is caught and reported as null so one bad
                // entry does not stop the loop.
                return TrimTrailingDirectorySeparators(Path.GetFullPath(Environment.ExpandEnvironmentVariables(path)));
            }
            catch
            {
                return null;
            }
        }

        private static bool IsSameOrUnder(string candidate, string root)
        {
            // Appending the separator keeps C:\Windows2 from matching C:\Windows while still
            // matching C:\Windows\System32.
            return string.Equals(candidate, root, StringComparison.OrdinalIgnoreCase)
                   || candidate.StartsWith(
                       root + Path.DirectorySeparatorChar,
                       StringComparison.OrdinalIgnoreCase);
        }

        private static void RejectExistingReparsePoint(string fullPath, string parameterName, string displayName)
        {
            // A root that does not exist yet is checked starting from its nearest parent.
            string existing = Directory.Exists(fullPath)
                ? fullPath
                : Directory.GetParent(fullPath)?.FullName;

            // Walks up to the volume root, checking each directory that exists; a junction or
            // symbolic link anywhere in the ancestry rejects the root, and missing ancestors are
            // simply passed over.
            while (!string.IsNullOrWhiteSpace(existing))
            {
                if (Directory.Exists(existing))
                {
                    FileAttributes attributes = new DirectoryInfo(existing).Attributes;
                    if ((attributes & FileAttributes.ReparsePoint) == FileAttributes.ReparsePoint)
                    {
                        throw PolicyViolation(
                            "The " + displayName + " folder '" + fullPath + "' cannot use reparse point '" + existing + "'.",
                            parameterName);
                    }
                }

                DirectoryInfo parent = Directory.GetParent(existing);
                if (parent == null)
                {
                    break;
                }

                existing = parent.FullName;
            }
        }

        /// <summary>
        /// Expands a descriptor path property for execution. Token paths resolve under the supplied
        /// effective root; absolute paths are returned unchanged (after environment expansion).
        /// </summary>
        public static string Resolve(string effectiveRoot, string storedValue)
        {
            // Null, empty or whitespace input is returned exactly as given, without trimming.
            if (string.IsNullOrWhiteSpace(storedValue))
            {
                return storedValue;
            }

            string value = storedValue.Trim();

            if (value.StartsWith(AdditionalContentRootToken, StringComparison.OrdinalIgnoreCase))
            {
                // "{AdditionalContentRoot}\pkg\a.msi" yields "pkg\a.msi"; separators are stripped
                // so Path.Combine does not treat the remainder as rooted and discard the root.
                string relative = value.Substring(AdditionalContentRootToken.Length)
                    .TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

                // With no effective root the default is resolved and validated, which can throw a
                // ContentRootPolicyException.
                string root = string.IsNullOrWhiteSpace(effectiveRoot)
                    ? ResolveRoot(null)
                    : effectiveRoot;

                // With root D:\Content, the example above becomes D:\Content\pkg\a.msi; a bare
                // token returns the root itself.
                string combined = string.IsNullOrEmpty(relative)
                    ? root
                    : Path.Combine(root, relative);

                // Expansion runs after combining, so variables in both the root and the relative
                // part are expanded.
                return Environment.ExpandEnvironmentVariables(combined);
            }

            // Non-token values are only expanded here; no containment or policy check is applied.
            return Environment.ExpandEnvironmentVariables(value);
        }

        /// <summary>
        /// Confines a caller-supplied content path: accepted only when it is the Additional Content root
        /// or resolves beneath it. Rejects anything outside it, any path segment naming a parent directory,
        /// UNC/device paths when the root is local, and any child path that traverses a reparse point
        /// (junction or symbolic link) below the root. On success <paramref name="confinedPath"/>
        /// is the canonical full path to act on.
        /// </summary>
        public static bool TryConfineToRoot(string effectiveRoot, string resolvedPath, out string confinedPath, out string reason)
        {
            bool ignored;
            return TryConfineToRoot(effectiveRoot, resolvedPath, out confinedPath, out reason, out ignored);
        }

        /// <summary>
        /// isExternalPath is set only for the UNC and outside-the-root rejections, letting callers
        /// tell those apart from malformed or reparse-point paths.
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

            // Checked on the raw text because GetFullPath would collapse ".." and hide the
            // traversal; segments are trimmed, so " .. " is caught too.
            if (HasParentSegment(trimmed))
            {
                reason = "Paths containing '..' are not allowed.";
                return false;
            }

            string fullRoot;
            string fullPath;
            try
            {
                // The root has environment variables expanded but the path does not, so the path
                // must already be expanded, as Resolve returns it.
                fullRoot = Path.GetFullPath(Environment.ExpandEnvironmentVariables(root))
                    .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                fullPath = Path.GetFullPath(trimmed)
                    .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            }
            catch (Exception ex)
            {
                reason = "The path is not a valid path: " + ex.Message;
                return false;
            }

            // UNC and device inputs are refused only when the root itself is local; under a UNC
            // root they go on to the containment check.
            if (IsUncOrDevicePath(trimmed) && !IsUncOrDevicePath(fullRoot))
            {
                reason = "Network (UNC) and device paths are not allowed.";
                isExternalPath = true;
                return false;
            }

            bool isRoot = string.Equals(fullPath, fullRoot, StringComparison.OrdinalIgnoreCase);
            // The separator suffix keeps D:\Content2\x from counting as a child of D:\Content.
            bool isChild = fullPath.StartsWith(
                fullRoot + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase);

            if (!isChild && !isRoot)
            {
                reason = "The path is outside the Additional Content folder.";
                isExternalPath = true;
                return false;
            }

            // A path that intentionally points at the Additional Content root itself may contain
            // reparse points as part of that configured ancestry. Child paths are still rejected if any
            // segment below the root is a junction/symlink, because that would permit escape.
            if (!isRoot && TraversesReparsePoint(fullRoot, fullPath))
            {
                reason = "The path passes through a junction or symbolic link.";
                return false;
            }

            // The canonical, trailing-separator-free path is returned, not the caller's text.
            confinedPath = fullPath;
            return true;
        }

        private static bool HasParentSegment(string path)
        {
            // Both separator kinds are split on, so "a/../b" is caught the same as "a\..\b".
            string[] segments = path.Split(new[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar });
            foreach (string segment in segments)
            {
                if (segment.Trim() == "..")
                {
                    return true;
                }
            }
            return false;
        }

        private static bool IsUncOrDevicePath(string path)
        {
            return IsUncPath(path) || IsDevicePath(path);
        }

        private static bool IsUncPath(string path)
        {
            // Any double leading slash counts as UNC unless it carries a device prefix.
            return (path.StartsWith(@"\\", StringComparison.Ordinal) || path.StartsWith("//", StringComparison.Ordinal))
                && !IsDevicePath(path);
        }

        private static bool IsDevicePath(string path)
        {
            return path.StartsWith(@"\\?\", StringComparison.Ordinal)
                || path.StartsWith(@"\\.\", StringComparison.Ordinal)
                || path.StartsWith(@"//?/", StringComparison.Ordinal)
                || path.StartsWith(@"//./", StringComparison.Ordinal);
        }

        /// <summary>
        /// Checks each segment below the root, for D:\C and D:\C\a\b first D:\C\a then D:\C\a\b. A
        /// missing segment ends the walk with false because nothing past it exists; any other error
        /// reading attributes returns true, so the path is refused.
        /// </summary>
        private static bool TraversesReparsePoint(string fullRoot, string fullPath)
        {
            string current = fullRoot;
            // Relies on the caller having confirmed fullPath starts with fullRoot plus a
            // separator.
            string remainder = fullPath.Substring(fullRoot.Length);
            // Only the primary separator is split on because GetFullPath has already normalized
            // the path.
            string[] segments = remainder.Split(new[] { Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);

            foreach (string segment in segments)
            {
                current = Path.Combine(current, segment);

                FileAttributes attributes;
                try
                {
                    attributes = File.GetAttributes(current);
                }
                catch (FileNotFoundException)
                {
                    return false;
                }
                catch (DirectoryNotFoundException)
                {
                    return false;
                }
                catch (Exception)
                {
                    return true;
                }

                if ((attributes & FileAttributes.ReparsePoint) == FileAttributes.ReparsePoint)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// One denied-roots entry: the raw path and whether its descendants are denied as well as
        /// the folder itself.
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

        /// <summary>
        /// Converts an absolute path back to a root-relative token when it is contained under the
        /// effective root, so descriptors can continue to reference relocatable root-relative paths.
        /// </summary>
        public static string Tokenize(string effectiveRoot, string absolutePath)
        {
            if (string.IsNullOrWhiteSpace(absolutePath) || string.IsNullOrWhiteSpace(effectiveRoot))
            {
                // Without both values there is nothing to compare, so the input comes back
                // unchanged.
                return absolutePath;
            }

            string fullRoot;
            string fullPath;
            try
            {
                fullRoot = Path.GetFullPath(Environment.ExpandEnvironmentVariables(effectiveRoot))
                    .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
                fullPath = Path.GetFullPath(Environment.ExpandEnvironmentVariables(absolutePath.Trim()));
            }
            catch (Exception)
            {
                // Any failure to canonicalize leaves the original value in place rather than
                // throwing.
                return absolutePath;
            }

            if (string.Equals(fullPath, fullRoot, StringComparison.OrdinalIgnoreCase))
            {
                // D:\Content with root D:\Content becomes the bare token, which Resolve maps back
                // to the root.
                return AdditionalContentRootToken;
            }

            string prefix = fullRoot + Path.DirectorySeparatorChar;
            if (fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
            {
                string relative = fullPath.Substring(fullRoot.Length)
                    .TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

                // D:\Content\pkg\a.msi becomes "{AdditionalContentRoot}\pkg\a.msi", the form
                // Resolve turns back into an absolute path under whatever root is then effective.
                return AdditionalContentRootToken + Path.DirectorySeparatorChar + relative;
            }

            // Paths outside the root are returned exactly as given, untrimmed and unexpanded.
            return absolutePath;
        }
    }
}
