/*
 * Keeps downloaded installer payloads in one folder on disk, keyed by a hash of each payload's
 * expected digest, so later sync runs can reuse a verified file instead of downloading it again.
 * The public constructor reads its settings from the registry. The folder is created, locked down
 * and cleared of partial downloads lazily on first use, and a failure there leaves the cache off
 * for this instance. Callers check IsEligible, get a path from GetEntryPath, register it with
 * AcquireLease under a run id, check it with VerifyEntry, and call EndRun when the run finishes.
 * EndRun drops that run's leases, deletes its entry folders when no other run holds them and no
 * schedule is due, then trims the cache to its size cap, oldest first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;
using System.Threading;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using AlroRex.Factories;
using AlroRex.Helpers;
using velveren.Logger;
using velveren.Logger.Extensions;
using Microsoft.Win32;
using TordeNia;

namespace AlroRex.Net
{
    /// <summary>
    /// A shared installer cache that survives a service update.
    ///
    /// The cache lives in <c>%ProgramData%\RallaTix\InstallerCache</c>. Keeping it there means a
    /// service update does not force a full re-download. A single layout is shared by the default
    /// configuration and the <c>InstallerCachePath</c> override, which only relocates the folder.
    ///
    /// Scope is deliberately narrow:
    /// <list type="bullet">
    /// <item><description>Only payloads with a verifiable digest and no random byte padding are
    /// eligible. The lookup key is derived from the expected digest, so a cached file is only
    /// reused for the digest it was stored under.</description></item>
    /// <item><description>Eligibility is gated on the <c>MultiSchedule</c> feature flag.</description></item>
    /// <item><description>Evicted when the machine has no sync schedule due within the lookahead
    /// window, and size-capped. Entries currently leased by a run are never deleted.</description></item>
    /// </list>
    /// </summary>
    public sealed class SharedInstallerCache : ISharedInstallerCache
    {
        /// <summary>
        /// Appended by ResolveRoot under a configured parent folder, so an override never points
        /// the cache straight at a folder it would delete from.
        /// </summary>
        internal const string OverrideSubfolder = "RallaTix-InstallerCache";
        /// <summary>
        /// Written into the root on first use; an existing non-empty folder without it is refused,
        /// so the cache only deletes content in a folder it set up.
        /// </summary>
        internal const string OwnershipMarker = ".velveren-installer-cache";

        /// <summary>
        /// Key under HKLM read by ReadDword and ReadString for every registry setting.
        /// </summary>
        private const string RegistrySubKey = @"SOFTWARE\RallaTix Publishing Service";
        private const int DefaultLookaheadMinutes = 120;
        private const int MaxLookaheadMinutes = 10080; // 7 days
        /// <summary>
        /// Gigabytes; the public constructor clamps it to 1..MaxSizeGbLimit and converts it to
        /// bytes, e.g. 20 becomes 21474836480.
        /// </summary>
        private const int DefaultMaxSizeGb = 20;
        private const int MaxSizeGbLimit = 2048;

        /// <summary>
        /// Lazy so services are resolved only on the first schedule or flag check; a null result is
        /// treated as no schedule or flag off.
        /// </summary>
        private readonly Lazy<ISyncScheduleService> _syncScheduleService;
        private readonly Lazy<IFeatureManagerService> _featureManagerService;
        /// <summary>
        /// Guards _leases and _evicting, which must be read and changed together.
        /// </summary>
        private readonly object _sync = new object();
        private readonly object _initSync = new object();
        /// <summary>
        /// Run id to the full entry file paths it leased; entry directories are derived from these
        /// paths when needed.
        /// </summary>
        private readonly Dictionary<Guid, HashSet<string>> _leases = new Dictionary<Guid, HashSet<string>>();
        /// <summary>
        /// Entry directories claimed for deletion; a claim is added under _sync before deleting and
        /// removed afterwards, so AcquireLease can refuse them and two evictions never delete the
        /// same folder.
        /// </summary>
        private readonly HashSet<string> _evicting = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        private static readonly TimeSpan FeatureFlagCacheDuration = TimeSpan.FromMinutes(5);
        /// <summary>
        /// Null until the flag is first read; paired with _multiScheduleCheckedAt for the
        /// five-minute cache.
        /// </summary>
        private bool? _multiScheduleEnabled;
        private DateTime _multiScheduleCheckedAt;

        private readonly VelverenLogger _logger;
        private readonly Func<DateTime> _clock;
        /// <summary>
        /// When set and it returns a value, that value replaces the feature flag check in
        /// IsEligible.
        /// </summary>
        private readonly Func<PayloadFile, bool> _eligibilityOverride;
        private readonly bool _enabled;
        private readonly TimeSpan _lookahead;
        private readonly long _maxBytes;

        /// <summary>The cache folder currently claimed by this process, if any.</summary>
        internal static string ActiveRoot { get; private set; }

        /// <summary>
        /// Defaults to HardenAcl and is only invoked when _hardenAcl is true.
        /// </summary>
        internal Action<string> AclHardener { get; set; } = HardenAcl;
        private readonly bool _hardenAcl;

        /// <summary>The cache folder. Only meaningful when the cache is enabled.</summary>
        public string Root { get; }

        /// <summary>
        /// Settings come from the registry: InstallerCacheEnabled defaults to 1 and any nonzero
        /// value enables; a lookahead of 20000 minutes is clamped to 10080, and a negative one
        /// becomes 0, which turns off the upcoming-schedule check. Any setting that is missing or
        /// unreadable falls back to its default.
        /// </summary>
        public SharedInstallerCache(IServiceProvider serviceProvider, ILoggerFactory loggerFactory = null)
            : this(
                  new Lazy<ISyncScheduleService>(() =>
                      serviceProvider?.GetService(typeof(ISyncScheduleService)) as ISyncScheduleService),
                  new Lazy<IFeatureManagerService>(() =>
                      serviceProvider?.GetService(typeof(IFeatureManagerService)) as IFeatureManagerService),
                  loggerFactory,
                  () => DateTime.Now,
                  ReadDword("InstallerCacheEnabled", 1) != 0,
                  TimeSpan.FromMinutes(Clamp(ReadDword("InstallerCacheLookaheadMinutes", DefaultLookaheadMinutes), 0, MaxLookaheadMinutes)),
                  Clamp(ReadDword("InstallerCacheMaxSizeGB", DefaultMaxSizeGb), 1, MaxSizeGbLimit) * 1024L * 1024L * 1024L,
                  ResolveRoot(ReadString("InstallerCachePath")),
                  null)
        {
        }

        /// <summary>Constructor for tests. Every knob is injectable.</summary>
        internal SharedInstallerCache(
            ISyncScheduleService syncScheduleService,
            ILoggerFactory loggerFactory,
            IFeatureManagerService featureManagerService,
            Func<DateTime> clock,
            bool enabled,
            TimeSpan lookahead,
            long maxBytes,
            string root,
            Func<PayloadFile, bool> eligibilityOverride,
            bool hardenAcl = true)
            : this(
                  new Lazy<ISyncScheduleService>(() => syncScheduleService),
                  new Lazy<IFeatureManagerService>(() => featureManagerService),
                  loggerFactory,
                  clock,
                  enabled,
                  lookahead,
                  maxBytes,
                  root,
                  eligibilityOverride,
                  hardenAcl)
        {
        }

        /// <summary>
        /// Only stores values; no disk access happens until first use.
        /// </summary>
        private SharedInstallerCache(
            Lazy<ISyncScheduleService> syncScheduleService,
            Lazy<IFeatureManagerService> featureManagerService,
            ILoggerFactory loggerFactory,
            Func<DateTime> clock,
            bool enabled,
            TimeSpan lookahead,
            long maxBytes,
            string root,
            Func<PayloadFile, bool> eligibilityOverride,
            bool hardenAcl = true)
        {
            _hardenAcl = hardenAcl;
            _syncScheduleService = syncScheduleService;
            _featureManagerService = featureManagerService;
            _logger = loggerFactory?.CreateInstance(nameof(SharedInstallerCache));
            // A null clock falls back to local time, matching the public constructor.
            _clock = clock ?? (() => DateTime.Now);
            _enabled = enabled;
            // The public constructor already clamps, but values passed by the test constructor are
            // not, so a negative lookahead is floored here.
            _lookahead = lookahead < TimeSpan.Zero ? TimeSpan.Zero : lookahead;
            _maxBytes = maxBytes;
            _eligibilityOverride = eligibilityOverride;
            Root = root;
        }

        // ISharedInstallerCache

        // Creating and preparing the folder is deferred until the cache is first used.
        private void EnsureInitialized()
        {
            // Lock-free fast path; _initFailed is written before the volatile _initialized, so a
            // reader that sees true also sees the final failure flag.
            if (!_enabled || _initialized) { return; }
            lock (_initSync)
            {
                if (_initialized) { return; }
                // Runs once per instance; a failure is remembered and never retried.
                _initFailed = !InitializeRoot();
                _initialized = true;
            }
        }

        private volatile bool _initialized;
        private volatile bool _initFailed;

        private bool IsUsable()
        {
            if (!_enabled) { return false; }
            EnsureInitialized();
            return !_initFailed;
        }

        /// <summary>
        /// Cheap checks run first so a null or unnamed file is rejected without triggering folder
        /// initialization.
        /// </summary>
        public bool IsEligible(PayloadFile file)
        {
            if (!_enabled || file?.DestinationFile == null || string.IsNullOrEmpty(file.DestinationFile.Name))
            {
                return false;
            }
            if (!IsUsable()) { return false; }
            // Only a zero count of random padding bytes passes, as the class summary requires.
            if (file.RandomByteCount != 0) { return false; }
            if (!PayloadVerifier.IsVerifiableDigest(file.ExpectedDigest)) { return false; }

            // A null override, or one that returns null, falls back to the MultiSchedule flag.
            var verifiedByEligibilityOverride = _eligibilityOverride?.Invoke(file);
            return verifiedByEligibilityOverride ?? IsMultiScheduleEnabled();
        }

        /// <summary>
        /// Layout is Root\&lt;64-char key&gt;\&lt;destination file name&gt;; throws when the cache
        /// is unusable, so callers should pass IsEligible first.
        /// </summary>
        public string GetEntryPath(PayloadFile file)
        {
            if (file == null) { throw new ArgumentNullException(nameof(file)); }
            if (!IsUsable()) { throw new InvalidOperationException($"The shared installer cache at {Root} is not available."); }
            return Path.Combine(Root, GetEntryKey(file), file.DestinationFile.Name);
        }

        /// <summary>
        /// Hashes the text "algorithm:digest" as UTF-8 with SHA-256 and writes the 32 bytes as 64
        /// lowercase hex characters, the form IsEntryKey recognises. Files stored under a different
        /// algorithm or digest get a different folder.
        /// </summary>
        internal static string GetEntryKey(PayloadFile file)
        {
            using (var sha = SHA256.Create())
            {
                var bytes = sha.ComputeHash(Encoding.UTF8.GetBytes($"{file.ExpectedDigestAlgorithm}:{file.ExpectedDigest}"));
                var hex = new StringBuilder(bytes.Length * 2);
                foreach (var b in bytes) { hex.Append(b.ToString("x2")); }
                return hex.ToString();
            }
        }

        /// <summary>
        /// An empty path is ignored; a run may lease several paths, and all of them are held until
        /// EndRun for that owner.
        /// </summary>
        public void AcquireLease(Guid owner, string entryPath)
        {
            if (string.IsNullOrEmpty(entryPath)) { return; }
            var dir = Path.GetDirectoryName(entryPath);
            lock (_sync)
            {
                // Refuses a folder mid-deletion; checking and recording under the same lock keeps
                // eviction from starting between the two.
                if (dir != null && _evicting.Contains(dir))
                {
                    throw new InvalidOperationException($"Shared installer cache entry {dir} is being evicted.");
                }
                if (!_leases.TryGetValue(owner, out var owned))
                {
                    owned = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                    _leases[owner] = owned;
                }
                // A set, so leasing the same path twice has no extra effect.
                owned.Add(entryPath);
            }
            // Done outside the lock; it bumps the folder's LastWriteTime, which EnforceSizeLimit
            // uses as the last-use time.
            TouchEntry(entryPath);
        }

        /// <summary>
        /// Returns false for a missing file; a mismatch deletes the file (only under Root) so the
        /// next download can replace it, while an exception returns false without deleting
        /// anything.
        /// </summary>
        public bool VerifyEntry(PayloadFile file, string entryPath)
        {
            try
            {
                if (!File.Exists(entryPath)) { return false; }
                if (PayloadVerifier.MatchesCatalogDigest(file, entryPath, out var failure))
                {
                    return true;
                }
                _logger?.LogWarning($"Shared installer cache entry {entryPath} failed verification ({failure}). Deleting it.");
                DeleteEntryFile(entryPath);
                return false;
            }
            catch (Exception e)
            {
                _logger?.LogException(
                    $"while verifying shared installer cache entry {entryPath}",
                    e,
                    string.Empty);
                return false;
            }
        }

        public void EndRun(Guid owner)
        {
            if (!_enabled) { return; }
            List<string> released;

            lock (_sync)
            {
                // Leased file paths become distinct folders, and the owner is removed before any
                // later step can fail or return.
                released = _leases.TryGetValue(owner, out var owned)
                    ? owned.Select(Path.GetDirectoryName).Where(d => d != null).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                    : new List<string>();
                _leases.Remove(owner);
            }
            // Even when the cache is unusable the leases above are still released.
            if (!IsUsable()) { return; }
            try
            {
                // Evaluated outside _sync because it calls the schedule service and may be slow.
                var scheduleIsUpcoming = IsScheduleUpcoming();
                var toDelete = new List<string>();
                lock (_sync)
                {
                    // Folders leased by other runs are kept regardless of schedule.
                    var stillLeased = GetLeasedDirectoriesLocked();
                    foreach (var dir in released)
                    {
                        if (stillLeased.Contains(dir))
                        {
                            _logger?.LogDebug($"Keeping {dir}: still in use by another sync run.");
                            continue;
                        }
                        if (scheduleIsUpcoming)
                        {
                            _logger?.LogDebug($"Keeping {dir}: a sync schedule is due within {_lookahead.TotalMinutes} minutes.");
                            continue;
                        }
                        // The root check keeps deletion inside the cache; a false from Add means
                        // another thread already claimed the folder.
                        if (!IsUnderRoot(dir) || !_evicting.Add(dir))
                        {
                            continue;
                        }
                        toDelete.Add(dir);
                    }
                }

                // Deletes outside the lock so other calls are not blocked; finally drops the claim
                // even if deletion throws.
                foreach (var dir in toDelete)
                {
                    try
                    {
                        _logger?.LogDebug($"Evicting {dir}: no sync schedule is due within {_lookahead.TotalMinutes} minutes.");
                        TryDeleteDirectory(dir);
                    }
                    finally
                    {
                        ReleaseEvictionClaim(dir);
                    }
                }

                // The size cap is applied after every run, whether or not a schedule kept the
                // released folders.
                EnforceSizeLimit();
            }
            catch (Exception e)
            {
                _logger?.LogException("while ending a sync run in the shared installer cache", e, string.Empty);
            }
        }

        /// <summary>
        /// True when a schedule is due now or has an occurrence before now + lookahead; e.g. now
        /// 10:00, lookahead 120 minutes, an occurrence at 11:30 falls before 12:00 and counts. Zero
        /// lookahead or any error gives false, which lets EndRun evict.
        /// </summary>
        internal bool IsScheduleUpcoming()
        {
            if (_lookahead <= TimeSpan.Zero) { return false; }
            try
            {
                var schedules = _syncScheduleService.Value;
                if (schedules == null) { return false; }

                var now = _clock();
                // A schedule that is already due counts as upcoming.
                if (schedules.GetDueSchedules(now)?.Count > 0) { return true; }

                var horizon = now + _lookahead;
                // A null list from the service is treated as no active schedules.
                var active = schedules.GetActiveSchedules() ?? Array.Empty<SyncScheduleEntry>();
                return active.Any(e => schedules.GetOccurrences(e, now, horizon)?.Count > 0);
            }
            catch (Exception e)
            {
                _logger?.LogException("while evaluating upcoming sync schedules", e, string.Empty);
                return false;
            }
        }

        /// <summary>
        /// Only folders named as 64 hex characters count, so other folders under Root are never
        /// measured or deleted. Sizes are measured once; e.g. with a 20 GB cap and entries of 8, 9
        /// and 6 GB, the oldest 8 GB entry is removed, leaving 15 GB, and the loop stops.
        /// </summary>
        internal void EnforceSizeLimit()
        {
            if (!Directory.Exists(Root)) { return; }
            var entries = new DirectoryInfo(Root).GetDirectories()
                .Where(d => IsEntryKey(d.Name))
                .Select(d => new
                {
                    Dir = d,
                    Size = GetDirectorySize(d)
                })
                .ToList();

            var total = entries.Sum(e => e.Size);
            if (total <= _maxBytes) { return; }

            // Oldest first. The directory is touched on every lease, so LastWrite tracks use.
            foreach (var entry in entries.OrderBy(x => x.Dir.LastWriteTimeUtc))
            {
                if (total <= _maxBytes) { break; }
                var dir = entry.Dir.FullName;
                lock (_sync)
                {
                    // Leased or already-claimed folders are skipped without lowering the total, so
                    // the loop can end still over the cap.
                    if (GetLeasedDirectoriesLocked().Contains(dir) || !_evicting.Add(dir))
                    {
                        continue;
                    }
                }
                try
                {
                    _logger?.LogInformation($"Shared installer cache is over its {_maxBytes / 1048576} MB limit. Evicting {dir}.");
                    // The total only drops on a successful delete.
                    if (TryDeleteDirectory(dir)) { total -= entry.Size; }
                }
                finally
                {
                    ReleaseEvictionClaim(dir);
                }
            }
        }

        // Internals

        private HashSet<string> GetLeasedDirectoriesLocked()
        {
            // Built fresh on each call from every run's leases; callers hold _sync.
            return new HashSet<string>(
                _leases.Values.SelectMany(s => s).Select(Path.GetDirectoryName).Where(d => d != null),
                StringComparer.OrdinalIgnoreCase);
        }

        private void ReleaseEvictionClaim(string dir)
        {
            lock (_sync) { _evicting.Remove(dir); }
        }

        private bool IsUnderRoot(string dir)
        {
            // The trailing separator stops a sibling such as InstallerCache2 from matching, and
            // the root itself never matches.
            var rootWithSeparator = Root.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return dir.StartsWith(rootWithSeparator, StringComparison.OrdinalIgnoreCase);
        }

        internal static bool IsEntryKey(string name)
        {
            // Accepts either case, though GetEntryKey only writes lowercase.
            return name != null && name.Length == 64 && name.All(c => (c >= '0' && c <= '9') || (c >= 'a' && c <= 'f') || (c >= 'A' && c <= 'F'));
        }

        private bool IsMultiScheduleEnabled()
        {
            // Uses real UTC time rather than the injected clock, so the five-minute flag cache
            // ignores a test clock.
            var now = DateTime.UtcNow;
            if (_multiScheduleEnabled.HasValue && now - _multiScheduleCheckedAt < FeatureFlagCacheDuration)
            {
                return _multiScheduleEnabled.Value;
            }

            bool enabled;
            try
            {
                enabled = _featureManagerService.Value?
                    .GetFeatureEnablement(FeatureFlags.MultiSchedule)
                    .GetAwaiter()
                    .GetResult() ?? false;
            }
            catch (Exception e)
            {
                // A failed read counts as disabled, and that result is cached for five minutes
                // like a real one.
                _logger?.LogDebug($"Unable to evaluate MultiSchedule feature flag: {e.Message}");
                enabled = false;
            }

            _multiScheduleEnabled = enabled;
            _multiScheduleCheckedAt = now;
            return enabled;
        }

        private bool InitializeRoot()
        {
            try
            {
                var marker = Path.Combine(Root, OwnershipMarker);
                // An existing empty folder is adopted; one with foreign content disables the
                // cache.
                if (Directory.Exists(Root) && !File.Exists(marker) && Directory.EnumerateFileSystemEntries(Root).Any())
                {
                    _logger?.LogWarning($"Shared installer cache disabled: {Root} already contains content not created by the cache. Choose an empty folder.");
                    return false;
                }

                Directory.CreateDirectory(Root);
                // SYSTEM and Administrators only, no inherited read for Users. Applied on
                // every start, not just creation, so an existing folder also drops the
                // inherited ProgramData ACL.
                if (_hardenAcl)
                {
                    // Hardening happens before the marker is written, so the marker file inherits
                    // the new rules.
                    AclHardener(Root);
                }
                if (!File.Exists(marker))
                {
                    File.WriteAllText(marker, "RallaTix shared installer cache. Content in this folder is deleted automatically.");
                }

                // A process that died mid-download leaves a .part that is never resumed.
                foreach (var partial in Directory.EnumerateFiles(Root, "*.part", SearchOption.AllDirectories))
                {
                    // Each failure is only logged, so one locked file does not fail
                    // initialization.
                    try { File.Delete(partial); }
                    catch (Exception e) { _logger?.LogDebug($"Unable to delete orphaned partial download {partial}: {e.Message}"); }
                }

                // Static, so the last instance to initialize sets it.
                ActiveRoot = Root;
                _logger?.LogInformation(
                    $"Shared installer cache ready at {Root} (lookahead {_lookahead.TotalMinutes} minutes, cap {_maxBytes / 1048576} MB).");
                return true;
            }
            catch (Exception e)
            {
                _logger?.LogException(
                    $"while initializing the shared installer cache at {Root}. The cache is disabled for this service run",
                    e,
                    string.Empty
                );
                // Any error here leaves _initFailed set for this instance.
                return false;
            }
        }

        /// <summary>
        /// Breaks inheritance from <c>C:\ProgramData</c> and grants full control to SYSTEM and
        /// Administrators only.
        /// </summary>
        private static void HardenAcl(string path)
        {
            var security = new DirectorySecurity();
            // Drops inherited entries without copying them, leaving only the rules added below.
            security.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);
            // ContainerInherit and ObjectInherit make the rule apply to entry folders and files
            // created later.
            security.AddAccessRule(new FileSystemAccessRule(
                new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null),
                FileSystemRights.FullControl,
                InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                PropagationFlags.None,
                AccessControlType.Allow));
            security.AddAccessRule(new FileSystemAccessRule(
                new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null),
                FileSystemRights.FullControl,
                InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                PropagationFlags.None,
                AccessControlType.Allow));
            // Replaces the folder's access rules with the protected set built above.
            Directory.SetAccessControl(path, security);
        }

        private void TouchEntry(string entryPath)
        {
            try
            {
                var dir = Path.GetDirectoryName(entryPath);
                // A folder that does not exist yet, before any download created it, is skipped;
                // other errors are only logged.
                if (dir != null && Directory.Exists(dir))
                {
                    Directory.SetLastWriteTimeUtc(dir, DateTime.UtcNow);
                }
            }
            catch (Exception e) { _logger?.LogDebug($"Unable to touch {entryPath}: {e.Message}"); }
        }

        private void DeleteEntryFile(string entryPath)
        {
            var dir = Path.GetDirectoryName(entryPath);
            // Files outside Root are never deleted.
            if (dir == null || !IsUnderRoot(dir)) { return; }
            try { File.Delete(entryPath); }
            catch (Exception e) { _logger?.LogDebug($"Unable to delete {entryPath}: {e.Message}"); }
        }

        private bool TryDeleteDirectory(string dir)
        {
            try
            {
                // A folder already gone counts as success, so EnforceSizeLimit still subtracts its
                // size.
                if (Directory.Exists(dir)) { Directory.Delete(dir, true); }
                return true;
            }
            catch (Exception e)
            {
                _logger?.LogDebug($"Unable to delete {dir}: {e.Message}");
                return false;
            }
        }

        private static long GetDirectorySize(DirectoryInfo dir)
        {
            // An unreadable folder counts as zero bytes and so adds nothing to the total.
            try { return dir.EnumerateFiles("*", SearchOption.AllDirectories).Sum(f => f.Length); }
            catch { return 0L; }
        }

        // Resolution

        /// <summary>
        /// Resolves the cache folder. An <c>InstallerCachePath</c> override names a parent folder
        /// and the cache is created under a fixed subfolder, so both configurations share one
        /// layout. Without an override the dedicated ProgramData folder is used.
        /// </summary>
        internal static string ResolveRoot(string overridePath)
        {
            // A whitespace-only value is treated as no override.
            if (!string.IsNullOrWhiteSpace(overridePath))
            {
                try
                {
                    // Environment variables are expanded and relative paths are resolved against
                    // the current directory. For example, D:\Data becomes
                    // D:\Data\RallaTix-InstallerCache. An unparsable path falls back to the
                    // ProgramData default.
                    var baseFolder = Path.GetFullPath(Environment.ExpandEnvironmentVariables(overridePath.Trim()));
                    return Path.Combine(baseFolder, OverrideSubfolder);
                }
                catch
                {
                    // Fall through to the default.
                }
            }

            // Default location under the all-users application data folder.
            return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "RallaTix",
                "InstallerCache");
        }

        /// <summary>
        /// For example Clamp(0, 1, 2048) returns 1 and Clamp(5000, 1, 2048) returns 2048.
        /// </summary>
        private static int Clamp(int value, int min, int max) => Math.Min(max, Math.Max(min, value));

        private static int ReadDword(string valueName, int defaultValue)
        {
            try
            {
                using (var hklm = Registry.LocalMachine)
                using (var key = hklm.OpenSubKey(RegistrySubKey, writable: false))
                {
                    // Only a DWORD value counts; a missing key, missing value or other type gives
                    // the default.
                    return key?.GetValue(valueName) is int v ? v : defaultValue;
                }
            }
            catch { return defaultValue; }
        }

        private static string ReadString(string valueName)
        {
            try
            {
                using (var hklm = Registry.LocalMachine)
                using (var key = hklm.OpenSubKey(RegistrySubKey, writable: false))
                {
                    // Null for a missing or non-string value, which ResolveRoot treats as no
                    // override.
                    return key?.GetValue(valueName) as string;
                }
            }
            catch { return null; }
        }
    }
}
