using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Helpers;

/// <summary>
/// Best-effort path comparison. Lexical normalization comes first, then OS lookups of mapped drives
/// and DFS targets, which fall back to empty results when the network APIs are unavailable.
/// </summary>
public static class NetworkPathHelper
{
    private const int NERR_Success = 0;
    private const int ERROR_MORE_DATA = 234;
    private const int UNIVERSAL_NAME_INFO_LEVEL = 1;
    private const int DfsStorageInfoLevel = 3;

    [DllImport("mpr.dll", EntryPoint = "WNetGetUniversalNameW", CharSet = CharSet.Unicode)]
    private static extern int WNetGetUniversalName(string lpLocalPath, int dwInfoLevel, IntPtr lpBuffer, ref int lpBufferSize);

    [DllImport("netapi32.dll", CharSet = CharSet.Unicode)]
    private static extern int NetDfsGetClientInfo(string dfsEntryPath, string serverName, string shareName, int level, out IntPtr buffer);

    [DllImport("netapi32.dll")]
    private static extern int NetApiBufferFree(IntPtr buffer);

    /// <summary>
    /// Normalizes a local or UNC path into a form that can reliably be used
    /// to detect whether two paths refer to the same location despite
    /// differing notations, e.g.:
    /// <code>
    ///"\\Server\Share\Folder"      =>  \\SERVER\SHARE\FOLDER
    ///"\\Server\Share\Folder\"     =>  \\SERVER\SHARE\FOLDER
    ///"\\Server\Share\Folder/"     =>  \\SERVER\SHARE\FOLDER
    /// </code>
    ///
    /// <b>NOTE</b>: This is lexical normalization with a couple of additions.
    /// <br/> Relative references are expanded.
    /// </summary>
    public static string NormalizePath(string path, VelverenLogger? logger = null)
    {
        if (string.IsNullOrWhiteSpace(path))
        {
            return string.Empty;
        }

        // Forward slashes are converted before collapsing, so a mixed "a/\b" also reduces to a
        // single separator.
        var normalizedPath = path.Trim().Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);

        // The leading pair of a UNC path is set aside, so the collapse loop cannot reduce
        // "\\Server" to "\Server".
        var isUncPath = normalizedPath.StartsWith(@"\\", StringComparison.Ordinal);
        var localPath = isUncPath ? normalizedPath.Substring(2) : normalizedPath;
        // One Replace pass turns three separators into two, so the loop repeats until no doubled
        // separator is left.
        while (localPath.Contains(@"\\"))
        {
            localPath = localPath.Replace(@"\\", @"\");
        }
        normalizedPath = isUncPath ? @"\\" + localPath : localPath;

        try
        {
            // Expands relative and "."/".." segments against the current directory. If it fails,
            // the lexical form from above is kept.
            normalizedPath = Path.GetFullPath(normalizedPath);
        }
        catch (Exception ex) when (ex is ArgumentException or NotSupportedException or PathTooLongException or System.Security.SecurityException)
        {
            logger?.LogDebug($"[{nameof(NetworkPathHelper)}] Could not expand [{path}] to a full path " +
                             $"({ex.GetType().Name}: {ex.Message}). Comparing the lexically normalized form [{normalizedPath}] instead.");
        }

        // Trailing separators are removed so "Folder\" and "Folder" compare equal.
        normalizedPath = normalizedPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);

        // Keep drive roots like "R:" as a root by appending the separator again.
        if (normalizedPath.EndsWith(":", StringComparison.Ordinal))
        {
            normalizedPath += Path.DirectorySeparatorChar;
        }
        // Comparing with an insensitive casing
        return normalizedPath.ToUpperInvariant();
    }

    /// <summary>
    /// Determines whether two local or UNC paths refer to the same location,
    /// case-, separator- and notation-insensitively.
    /// <para>
    /// Prefer over string equality whenever a user-entered path is compared
    /// against a path the product resolved or normalized itself.
    /// </para>
    /// </summary>
    public static bool PathsMatch(string first, string second, VelverenLogger? logger = null)
        => PathsMatch(first, second, GetEquivalentNetworkPaths, logger);

    /// <summary>
    /// Same comparison with an injectable network-alias resolver. The
    /// resolver returns every UNC location equivalent to the given
    /// normalized path - the universal name a mapped drive resolves to and
    /// all of a DFS entry's storage targets. This lets the comparison be
    /// exercised without the OS network APIs.
    /// </summary>
    public static bool PathsMatch(string first, string second,
        Func<string, VelverenLogger?, IEnumerable<string>> networkAliasExpander, VelverenLogger? logger = null)
    {
        if (networkAliasExpander is null)
        {
            throw new ArgumentNullException(nameof(networkAliasExpander));
        }

        var firstNormalized = NormalizePath(first, logger);
        var secondNormalized = NormalizePath(second, logger);
        // An empty or whitespace path never matches anything, not even another empty path.
        if (firstNormalized.Length == 0 || secondNormalized.Length == 0)
        {
            return false;
        }

        // Identical normalized forms match without any network lookup.
        if (string.Equals(firstNormalized, secondNormalized, StringComparison.Ordinal))
        {
            return true;
        }

        var firstCandidates = GetCandidates(firstNormalized, networkAliasExpander, logger);
        var secondCandidates = GetCandidates(secondNormalized, networkAliasExpander, logger);
        // A match needs only one shared resolved form. For example, "R:\App" and "\\SRV\SHARE\App"
        // match when R: maps to \\SRV\SHARE.
        var match = firstCandidates.Overlaps(secondCandidates);
        if (!match)
        {
            logger?.LogDebug($"[{nameof(NetworkPathHelper)}] [{first}] and [{second}] are different locations. " +
                             $"Resolved forms of the first: [{string.Join("], [", firstCandidates)}]. " +
                             $"Resolved forms of the second: [{string.Join("], [", secondCandidates)}].");
        }

        return match;
    }

    private static HashSet<string> GetCandidates(string normalizedPath,
        Func<string, VelverenLogger?, IEnumerable<string>> networkAliasExpander, VelverenLogger? logger)
    {
        var candidates = new HashSet<string>(StringComparer.Ordinal)
        {
            normalizedPath
        };

        // A null result from the resolver is treated as having no aliases.
        foreach (var equivalentPath in networkAliasExpander(normalizedPath, logger) ?? [])
        {
            // Aliases go through the same normalization so the ordinal set comparison works. Empty
            // results are dropped.
            var equivalentNormalized = NormalizePath(equivalentPath, logger);
            if (equivalentNormalized.Length > 0)
            {
                candidates.Add(equivalentNormalized);
            }
        }

        return candidates;
    }

    /// <summary>
    /// Every UNC location equivalent to the given normalized path: the
    /// universal name a mapped drive resolves to, and the storage targets of
    /// the DFS entry the path belongs to (the namespace and its queried
    /// suffix).
    /// <para>
    /// Best effort: on machines without the relevant network components
    /// every lookup simply comes back empty and the paths are only compared
    /// lexically.
    /// </para>
    /// </summary>
    private static IEnumerable<string> GetEquivalentNetworkPaths(string normalizedPath, VelverenLogger? logger)
    {
        var aliases = new List<string>();

        var universalName = GetUniversalName(normalizedPath, logger);
        if (!string.IsNullOrEmpty(universalName))
        {
            aliases.Add(universalName);
        }

        // DFS is queried for the path itself and for its universal name. An empty universal name
        // is filtered out, and Distinct stops the same path from being queried twice.
        foreach (var queriedPath in new[] { normalizedPath, universalName }
                     .Where(p => !string.IsNullOrEmpty(p)).Distinct(StringComparer.OrdinalIgnoreCase))
        {
            aliases.AddRange(GetDfsStorageTargets(queriedPath, logger));
        }

        return aliases;
    }

    private static string GetUniversalName(string path, VelverenLogger? logger)
    {
        // Only meaningful for drive-mapped paths.
        if (path.StartsWith(@"\\", StringComparison.Ordinal))
        {
            return string.Empty;
        }

        // Starts at 1024 bytes. On ERROR_MORE_DATA the API writes the required size into
        // bufferSize, so one retry with a buffer of that size follows.
        var bufferSize = 1024;
        var buffer = Marshal.AllocHGlobal(bufferSize);
        try
        {
            var result = WNetGetUniversalName(path, UNIVERSAL_NAME_INFO_LEVEL, buffer, ref bufferSize);
            if (result == ERROR_MORE_DATA)
            {
                Marshal.FreeHGlobal(buffer);
                buffer = Marshal.AllocHGlobal(bufferSize);
                result = WNetGetUniversalName(path, UNIVERSAL_NAME_INFO_LEVEL, buffer, ref bufferSize);
            }

            if (result != NERR_Success)
            {
                logger?.LogDebug($"[{nameof(NetworkPathHelper)}] No universal name for [{path}] (WNetGetUniversalName returned {result}).");
                return string.Empty;
            }

            // The string is copied out here, before the finally block frees the buffer it was
            // written into.
            var nameInfo = Marshal.PtrToStructure<UNIVERSAL_NAME_INFO>(buffer);
            var uncPath = Marshal.PtrToStringUni(nameInfo.lpUniversalName) ?? string.Empty;
            if (uncPath.Length > 0)
            {
                logger?.LogDebug($"[{nameof(NetworkPathHelper)}] [{path}] resolves to universal name [{uncPath}].");
            }

            return uncPath;
        }
        catch (Exception ex) when (ex is DllNotFoundException or EntryPointNotFoundException)
        {
            logger?.LogDebug($"[{nameof(NetworkPathHelper)}] The WNet API is unavailable, skipping mapped-drive resolution for [{path}]: {ex.Message}");
            return string.Empty;
        }
        finally
        {
            Marshal.FreeHGlobal(buffer);
        }
    }

    /// <summary>
    /// Queries every successively shorter prefix of the UNC path against
    /// NetDfsGetClientInfo (the first hit wins). The returned entry's storage
    /// targets are rebuilt from the suffix past that entry, so the path's
    /// subfolder is preserved.
    /// </summary>
    private static IEnumerable<string> GetDfsStorageTargets(string path, VelverenLogger? logger)
    {
        // Only UNC paths can belong to a DFS namespace.
        if (!path.StartsWith(@"\\", StringComparison.Ordinal))
        {
            yield break;
        }

        // Prefixes come deepest first, so the most specific DFS entry is found before its parents.
        foreach (var candidateEntry in GetPathPrefixes(path))
        {
            // A prefix that is not a DFS entry, or has no usable targets, falls through to the
            // next shorter one.
            if (!TryGetDfsInfo(candidateEntry, logger, out var dfsEntryPath, out var storages))
            {
                continue;
            }

            foreach (var storage in storages)
            {
                var storagePath = BuildStorageTargetPath(path, dfsEntryPath, storage.ServerName, storage.ShareName);
                logger?.LogDebug($"[{nameof(NetworkPathHelper)}] DFS entry [{dfsEntryPath}] for [{path}] has storage target [{storagePath}].");
                yield return storagePath;
            }

            // The deepest entry covering the path wins.
            yield break;
        }
    }

    /// <summary>
    /// Rewrites a storage target of the queried entry into the location the
    /// queried path actually refers to. For a multi-level DFS path the
    /// storage target covers the queried entry while the queried path may
    /// extend past it, e.g.
    /// <code>
    /// path         = \\DOMAIN\Namespace\Folder\Sub\App
    /// queriedEntry = \\DOMAIN\Namespace\Folder
    /// storage      = \\FILESERVER\Share\Target
    ///   =>           \\FILESERVER\Share\Target\Sub\App
    /// </code>
    /// </summary>
    internal static string BuildStorageTargetPath(string path, string queriedEntry, string serverName, string shareName)
    {
        // The suffix keeps its leading separator. For example, path \\D\N\F\Sub with entry \\D\N\F
        // gives "\Sub". If the path does not extend past the entry, the bare storage root is
        // returned.
        var queriedSuffix = path.Length > queriedEntry.Length && path.StartsWith(queriedEntry, StringComparison.OrdinalIgnoreCase)
            ? path.Substring(queriedEntry.Length)
            : string.Empty;

        // Separators are trimmed from the share name so joining it with the suffix never doubles a
        // separator.
        return $@"\\{serverName}\{shareName.Trim(Path.DirectorySeparatorChar)}{queriedSuffix}";
    }

    /// <summary>
    /// Yields this path followed by every successively shorter prefix of
    /// it that still holds the server and at least one share segment, e.g.
    /// <code>
    /// \\DOMAIN\Namespace\Folder\Sub\App
    ///   =>
    /// \\DOMAIN\Namespace\Folder\Sub\App
    /// \\DOMAIN\Namespace\Folder\Sub
    /// \\DOMAIN\Namespace\Folder
    /// \\DOMAIN\Namespace
    /// </code>
    /// </summary>
    private static IEnumerable<string> GetPathPrefixes(string path)
    {
        // Drop the leading "\\".
        var segments = path.Substring(2).Split(new[] { Path.DirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);

        // A UNC path needs the server plus at least one share segment.
        for (var count = segments.Length; count >= 2; count--)
        {
            // Five segments yield four prefixes, with counts 5 down to 2.
            yield return @"\\" + string.Join(Path.DirectorySeparatorChar.ToString(), segments.Take(count));
        }
    }

    private static bool TryGetDfsInfo(string entryPath, VelverenLogger? logger,
        out string dfsEntryPath, out IReadOnlyList<DFS_STORAGE_INFO> storages)
    {
        dfsEntryPath = string.Empty;
        storages = [];

        var buffer = IntPtr.Zero;
        try
        {
            // Null server and share names mean the entry path alone identifies the lookup. Level 3
            // returns the DFS_INFO_3 layout in an API-allocated buffer, which the finally block
            // releases with NetApiBufferFree.
            var result = NetDfsGetClientInfo(entryPath, null, null, DfsStorageInfoLevel, out buffer);
            if (result != NERR_Success || buffer == IntPtr.Zero)
            {
                return false;
            }

            var info = Marshal.PtrToStructure<DFS_INFO_3>(buffer);
            // Falls back to the queried path when the API returns no entry path.
            dfsEntryPath = (info.EntryPath ?? entryPath).TrimEnd(Path.DirectorySeparatorChar);

            var storageList = new List<DFS_STORAGE_INFO>((int)info.NumberOfStorages);
            var storageSize = Marshal.SizeOf<DFS_STORAGE_INFO>();
            for (var storages_i = 0; storages_i < info.NumberOfStorages; storages_i++)
            {
                // The storage records are contiguous, so element i sits at Storage + i * struct
                // size.
                var storagePtr = IntPtr.Add(info.Storage, storages_i * storageSize);
                var storage = Marshal.PtrToStructure<DFS_STORAGE_INFO>(storagePtr);
                // Targets missing a server or share are skipped. An entry with none left counts as
                // a miss.
                if (string.IsNullOrEmpty(storage.ServerName) || string.IsNullOrEmpty(storage.ShareName))
                {
                    continue;
                }

                storageList.Add(storage);
            }

            storages = storageList;
            return storageList.Count > 0;
        }
        catch (Exception ex) when (ex is DllNotFoundException or EntryPointNotFoundException)
        {
            logger?.LogDebug($"[{nameof(NetworkPathHelper)}] The DFS client API is unavailable, skipping DFS resolution for [{entryPath}]: {ex.Message}");
            return false;
        }
        finally
        {
            if (buffer != IntPtr.Zero)
            {
                NetApiBufferFree(buffer);
            }
        }
    }

    /// <summary>
    /// These layouts must keep the native field order. Reordering or adding fields breaks
    /// PtrToStructure and the storage offset arithmetic.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct UNIVERSAL_NAME_INFO
    {
        public IntPtr lpUniversalName;     // PWSTR
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct DFS_INFO_3
    {
        [MarshalAs(UnmanagedType.LPWStr)]
        public string? EntryPath;

        [MarshalAs(UnmanagedType.LPWStr)]
        public string? Comment;

        public uint State;

        public uint NumberOfStorages;

        public IntPtr Storage;             // DFS_STORAGE_INFO[NumberOfStorages]
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    private struct DFS_STORAGE_INFO
    {
        public uint State;

        [MarshalAs(UnmanagedType.LPWStr)]
        public string? ServerName;

        [MarshalAs(UnmanagedType.LPWStr)]
        public string? ShareName;
    }
}
