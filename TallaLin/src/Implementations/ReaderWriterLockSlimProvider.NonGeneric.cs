/*
 * Wraps a recursive ReaderWriterLockSlim so callers can take a read or write lock with a timeout
 * and get back a disposable handle that releases it. Each entry and exit is written to the event
 * log helper with the caller's member name. On timeout, an error entry is logged and a
 * TimeoutException is thrown, so the caller gets no handle to release. The handle measures how
 * long the lock was held and releases it on its first Dispose. Dispose it on the thread that
 * acquired the lock, ideally through a using block, because ReaderWriterLockSlim ties ownership to
 * the thread.
 */
using VellaRix;
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Threading;

namespace TallaLin.Implementations
{
    /// <summary>
    /// Manages a ReaderWriterLockSlim instance for thread-safe access to the Settings.xml file.
    /// </summary>
    public class ReaderWriterLockSlimProvider : IDisposable
    {
        /// <summary>
        /// SupportsRecursion lets a thread that already holds the lock enter again, for example a
        /// write-lock holder taking a read lock. Each entry returns its own Releaser, and every one
        /// must be disposed before the lock is fully released.
        /// </summary>
        private readonly ReaderWriterLockSlim _lock = new(LockRecursionPolicy.SupportsRecursion);
        private readonly EventLogHelper _eventLogHelper;
        /// <summary>
        /// Wait limit in milliseconds passed to each TryEnter call; the default of 60000 is one
        /// minute.
        /// </summary>
        private readonly int _timeout;
        private bool _disposed;

        public ReaderWriterLockSlimProvider(EventLogHelper eventLogHelper, int timeout = 60000)
        {
            _eventLogHelper = eventLogHelper;
            _timeout = timeout;
        }

        /// <summary>
        /// When callerName is omitted, the compiler fills it with the calling member's name; it
        /// only feeds log text.
        /// </summary>
        public IDisposable EnterReadLock([CallerMemberName] string? callerName = null)
        {
            if (_lock.TryEnterReadLock(_timeout))
            {
                _eventLogHelper.WriteEntry($"{callerName} has requested read lock on Settings.xml, Entering read lock", EventLogEntryType.Information, EventLogHelper.EventID.EnterSlimReadLock);
                return new Releaser(_lock, LockType.Read, callerName, _eventLogHelper);
            }
            else
            {
                _eventLogHelper.WriteEntry($"{callerName} failed to enter read lock within {_timeout} ms", EventLogEntryType.Error, EventLogHelper.EventID.SlimReadLockTimeout);
                throw new TimeoutException($"{callerName} failed to enter read lock within {_timeout} ms");
            }
        }

        public IDisposable EnterWriteLock([CallerMemberName] string? callerName = null)
        {
            if (_lock.TryEnterWriteLock(_timeout))
            {
                _eventLogHelper.WriteEntry($"{callerName} has requested write lock on Settings.xml, Entering write lock", EventLogEntryType.Information, EventLogHelper.EventID.EnterSlimWriteLock);
                return new Releaser(_lock, LockType.Write, callerName, _eventLogHelper);
            }
            else
            {
                _eventLogHelper.WriteEntry($"{callerName} failed to enter write lock within {_timeout} ms", EventLogEntryType.Error, EventLogHelper.EventID.SettingsWriteLockTimeout);
                throw new TimeoutException($"{callerName} failed to enter write lock within {_timeout} ms");
            }
        }

        /// <summary>
        /// Represents one acquisition and remembers which exit call matches it.
        /// </summary>
        private class Releaser(ReaderWriterLockSlim lockSlim, LockType lockType, string? callerName, EventLogHelper eventLogHelper) : IDisposable
        {
            private readonly ReaderWriterLockSlim _lock = lockSlim;
            private readonly LockType _lockType = lockType;
            private readonly string? _callerName = callerName;
            private readonly EventLogHelper _eventLogHelper = eventLogHelper;
            /// <summary>
            /// Starts right after the lock is acquired, so the elapsed time logged on Dispose is
            /// the hold time.
            /// </summary>
            private readonly Stopwatch _stopwatch = Stopwatch.StartNew();
            private readonly PerfTimerLogger _perfTimerLogger = new($"Settings.xml {lockType} lock at request of {callerName}", 5, false, false, true);
            private bool _disposed;

            public void Dispose()
            {
                // The guard makes repeat Dispose calls no-ops, so the lock is not exited a second
                // time for the same entry.
                if (!_disposed)
                {
                    _stopwatch.Stop();
                    _perfTimerLogger.Dispose();
                    if (_lockType == LockType.Read)
                    {
                        _eventLogHelper.WriteEntry($"{_callerName} exiting read lock after {_stopwatch.ElapsedMilliseconds} ms", EventLogEntryType.Information, EventLogHelper.EventID.ExitSlimReadLock);
                        _lock.ExitReadLock();
                    }
                    else
                    {
                        _eventLogHelper.WriteEntry($"{_callerName} exiting write lock after {_stopwatch.ElapsedMilliseconds} ms", EventLogEntryType.Information, EventLogHelper.EventID.ExitSlimWriteLock);
                        _lock.ExitWriteLock();
                    }
                    _disposed = true;
                }
            }
        }

        private enum LockType
        {
            Read,
            Write
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Outstanding Releasers call Exit on this same lock object, so they must be disposed
        /// before the lock itself is disposed here.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    _lock.Dispose();
                }
                _disposed = true;
            }
        }
    }
}
