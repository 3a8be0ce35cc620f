using System;
using System.Collections.Concurrent;
using System.IO;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;
using System.Threading;

namespace velveren.Logger
{
    /// <summary>
    /// Provides cross-process locking capabilities for log file writes using a named mutex.
    /// </summary>
    internal static class VelverenMutexLockProvider
    {
        /// <summary>
        /// The cache key is case-insensitive, but the mutex name hashes the exact string of the
        /// first call. Paths are not normalized, so another process spelling the path differently
        /// gets a different mutex.
        /// </summary>
        private static readonly ConcurrentDictionary<string, Mutex> _mutexCache = new ConcurrentDictionary<string, Mutex>(StringComparer.OrdinalIgnoreCase);

        private const int LockTimeoutMilliseconds = 5000;

        /// <summary>
        /// Gets or creates a named mutex for a specific log file path.
        /// Uses DACL hardening with graceful fallback for non-admin processes.
        /// </summary>
        private static Mutex GetMutexForLogFile(string logFilePath)
        {
            return _mutexCache.GetOrAdd(logFilePath, path => CreateOrOpenSharedMutex(GenerateMutexName(path)));
        }

        /// <summary>
        /// Creates a new named mutex with hardened DACL, or opens an existing one.
        /// Falls back gracefully for non-admin processes.
        /// </summary>
        private static Mutex CreateOrOpenSharedMutex(string mutexName)
        {
            // Fallback order: create with the ACL, then open the existing mutex with only Modify
            // and Synchronize, then use a session-local mutex. If the named mutex already exists
            // and the caller lacks full control over it, the constructor throws
            // UnauthorizedAccessException, which leads to the open step.
            try
            {
                // Build the mutex security descriptor with Modify + Synchronize rights
                var security = BuildMutexSecurity();

                // Create the mutex with the hardened security descriptor
                return CreateMutexWithSecurity(mutexName, security);
            }
            catch (UnauthorizedAccessException)
            {
                // Process doesn't have permission to create this mutex with the specified rights
                // Fall back to opening an existing mutex with minimal rights
                try
                {
                    return OpenExistingWithMinimalRights(mutexName);
                }
                catch (Exception)
                {
                    // Last resort: fall back to a session-local mutex
                    return CreateSessionLocalMutex(mutexName);
                }
            }
            catch (Exception)
            {
                // Any other error: fall back to a session-local mutex
                return CreateSessionLocalMutex(mutexName);
            }
        }

        /// <summary>
        /// Builds a MutexSecurity object with ACEs granting WorldSid Modify and Synchronize rights.
        /// </summary>
        internal static MutexSecurity BuildMutexSecurity()
        {
            var security = new MutexSecurity();

            // Add ACE for WorldSid: Allow Modify + Synchronize rights
            // MutexRights.Modify is required to call Mutex.ReleaseMutex()
            // MutexRights.Synchronize is required to call Mutex.WaitOne() (SYNCHRONIZE access bit)
            var worldSid = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
            // This rule grants Everyone no other right, such as changing the ACL.
            security.AddAccessRule(new MutexAccessRule(
                worldSid,
                MutexRights.Modify | MutexRights.Synchronize,
                AccessControlType.Allow));

            return security;
        }

        /// <summary>
        /// Creates a new Mutex with the specified security and rights.
        /// </summary>
        private static Mutex CreateMutexWithSecurity(string mutexName, MutexSecurity security)
        {
            bool createdNew;
            return new Mutex(false, mutexName, out createdNew, security);
        }

        /// <summary>
        /// Opens an existing Mutex with Modify and Synchronize rights.
        /// </summary>
        private static Mutex OpenExistingWithMinimalRights(string mutexName)
        {
            return Mutex.OpenExisting(mutexName, MutexRights.Modify | MutexRights.Synchronize);
        }

        /// <summary>
        /// Creates a session-local mutex as a last resort fallback.
        /// This doesn't have global scope but allows the process to function.
        /// </summary>
        private static Mutex CreateSessionLocalMutex(string globalMutexName)
        {
            // "Global\velveren.logger.<hash>" becomes "Local\velveren.logger.<hash>". It only
            // excludes processes in the same session, so writers in other sessions are not
            // serialized against this one.
            string localMutexName = "Local\\" + globalMutexName.Substring(globalMutexName.IndexOf('\\') + 1);
            return new Mutex(false, localMutexName);
        }

        /// <summary>
        /// Generates a deterministic mutex name based on the full log file path using SHA256.
        /// All mutexes are named in Global\ scope.
        /// </summary>
        private static string GenerateMutexName(string logFilePath)
        {
            using (var sha256 = SHA256.Create())
            {
                // Hashing gives a 64-character lowercase hex string with no backslashes, which a
                // mutex name may not contain after its namespace prefix. The full name is 87
                // characters long.
                var hashBytes = sha256.ComputeHash(Encoding.UTF8.GetBytes(logFilePath));
                string hashedPath = BitConverter.ToString(hashBytes).Replace("-", "").ToLower();
                return "Global\\velveren.logger." + hashedPath;
            }
        }

        /// <summary>
        /// Executes an action with cross-process exclusive access to a log file.
        /// </summary>
        /// <param name="logFilePath">Full path to the log file.</param>
        /// <param name="action">The action to execute while holding the mutex.</param>
        public static void ExecuteWithLock(string logFilePath, Action action)
        {
            if (string.IsNullOrEmpty(logFilePath))
            {
                // An empty path also throws ArgumentNullException.
                throw new ArgumentNullException(nameof(logFilePath));
            }
            if (action == null)
            {
                throw new ArgumentNullException(nameof(action));
            }

            var mutex = GetMutexForLogFile(logFilePath);

            try
            {
                // On timeout the action never runs and an IOException is thrown instead.
                if (!mutex.WaitOne(LockTimeoutMilliseconds, false))
                {
                    throw new IOException($"Unable to acquire cross-process lock for log file '{logFilePath}' within {LockTimeoutMilliseconds}ms. " +
                                          "Another process may be holding the mutex or have abandoned it.");
                }

                try
                {
                    // Mutex ownership is per thread, so the action must finish synchronously on
                    // this thread; ReleaseMutex from another thread throws. Nesting on the same
                    // path from the same thread is allowed, with each wait matched by a release.
                    action();
                }
                finally
                {
                    mutex.ReleaseMutex();
                }
            }
            catch (AbandonedMutexException)
            {
                // Previous process crashed while holding the mutex.
                // Note: AbandonedMutexException is thrown AFTER acquiring the lock, not before.
                // We can proceed with our work now that we own the mutex.
                try
                {
                    action();
                }
                finally
                {
                    try
                    {
                        mutex.ReleaseMutex();
                    }
                    catch (ApplicationException)
                    {
                        // Mutex may already be released or abandoned by another thread.
                        // Safe to ignore - we've already completed our work.
                    }
                }
            }
        }

        /// <summary>
        /// Cleans up all cached mutexes.
        /// </summary>
        internal static void ClearCache()
        {
            // Dispose errors are ignored so every handle is tried before the cache is emptied.
            // Later calls create new handles.
            foreach (var mutex in _mutexCache.Values)
            {
                try
                {
                    mutex.Dispose();
                }
                catch { }
            }
            _mutexCache.Clear();
        }
    }
}
