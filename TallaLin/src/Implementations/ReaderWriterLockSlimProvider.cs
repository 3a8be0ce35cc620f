/*
 * Wraps a ReaderWriterLockSlim so callers acquire read or write access with a timeout and release
 * it by disposing the returned handle, typically in a using block. Entry, exit and timeout can
 * each be reported through an optional logging callback with a severity and a numeric event id.
 * The type parameter only labels log messages with its full name. Handles time how long the lock
 * was held and report that duration on release.
 */
using System;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using System.Threading;

namespace TallaLin.Implementations
{
    public class ReaderWriterLockSlimProvider<T> : IDisposable
    {
        /// <summary>
        /// Recursion is allowed so a thread already holding the lock can enter it again, for
        /// example taking a read lock inside its own write lock.
        /// </summary>
        private readonly ReaderWriterLockSlim _lock = new ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion);
        private readonly Action<string, EventLogEntryType, int> _logEvent;
        /// <summary>
        /// Milliseconds to wait before giving up; the default is 60000, one minute, and -1 waits
        /// without limit.
        /// </summary>
        private readonly int _timeout;

        private const int EnterSlimReadLockId = 1001;
        private const int EnterSlimWriteLockId = 1002;
        private const int ExitSlimReadLockId = 1003;
        private const int ExitSlimWriteLockId = 1004;
        private const int SlimReadLockTimeoutId = 1005;
        private const int SettingsWriteLockTimeoutId = 1006;

        private bool _disposed;

        private enum LockType
        {
            Read,
            Write
        }

        public ReaderWriterLockSlimProvider(Action<string, EventLogEntryType, int> logEvent = null, int timeout = 60000)
        {
            _logEvent = logEvent;
            _timeout = timeout;
        }

        public IDisposable EnterReadLock([CallerMemberName] string callerName = null)
        {
            // On timeout nothing is held, so the method logs an error and throws instead of
            // returning a handle.
            if (_lock.TryEnterReadLock(_timeout))
            {
                _logEvent?.Invoke(callerName + " has requested read lock on " + typeof(T).FullName + ", Entering read lock", EventLogEntryType.Information, EnterSlimReadLockId);
                return new Releaser(_lock, LockType.Read, callerName, _logEvent);
            }

            _logEvent?.Invoke(string.Format("{0} failed to enter read lock within {1} ms", callerName, _timeout), EventLogEntryType.Error, SlimReadLockTimeoutId);
            throw new TimeoutException(string.Format("{0} failed to enter read lock within {1} ms", callerName, _timeout));
        }

        public IDisposable EnterWriteLock([CallerMemberName] string callerName = null)
        {
            if (_lock.TryEnterWriteLock(_timeout))
            {
                _logEvent?.Invoke(callerName + " has requested write lock on " + typeof(T).FullName + ", Entering write lock", EventLogEntryType.Information, EnterSlimWriteLockId);
                // The handle must be disposed on the thread that entered, since
                // ReaderWriterLockSlim ties each held lock to its owning thread.
                return new Releaser(_lock, LockType.Write, callerName, _logEvent);
            }

            _logEvent?.Invoke(string.Format("{0} failed to enter write lock within {1} ms", callerName, _timeout), EventLogEntryType.Error, SettingsWriteLockTimeoutId);
            throw new TimeoutException(string.Format("{0} failed to enter write lock within {1} ms", callerName, _timeout));
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    _lock.Dispose();
                }

                // The flag makes repeated Dispose calls harmless.
                _disposed = true;
            }
        }

        /// <summary>
        /// Handle returned by the enter methods; it records which kind of lock it releases and
        /// starts timing as soon as it is created.
        /// </summary>
        private class Releaser : IDisposable
        {
            private readonly ReaderWriterLockSlim _lock;
            private readonly LockType _lockType;
            private readonly string _callerName;
            private readonly Action<string, EventLogEntryType, int> _logEvent;
            private readonly Stopwatch _stopwatch;

            private bool _disposed;

            public Releaser(ReaderWriterLockSlim lockSlim, LockType lockType, string callerName, Action<string, EventLogEntryType, int> logEvent)
            {                
                _lock = lockSlim;
                _lockType = lockType;
                _callerName = callerName;
                _logEvent = logEvent;
                _stopwatch = Stopwatch.StartNew();
            }

            public void Dispose()
            {
                // The exit runs once only; a second Dispose does nothing, so the lock count cannot
                // be decremented twice.
                if (!_disposed)
                {
                    // Elapsed time spans lock entry to release, so a handle disposed 250 ms after
                    // entry logs 250 ms.
                    _stopwatch.Stop();
                    if (_lockType == LockType.Read)
                    {
                        _logEvent?.Invoke(string.Format("{0} exiting read lock after {1} ms", _callerName, _stopwatch.ElapsedMilliseconds), EventLogEntryType.Information, ExitSlimReadLockId);
                        _lock.ExitReadLock();
                    }
                    else
                    {
                        _logEvent?.Invoke(string.Format("{0} exiting write lock after {1} ms", _callerName, _stopwatch.ElapsedMilliseconds), EventLogEntryType.Information, ExitSlimWriteLockId);
                        _lock.ExitWriteLock();
                    }

                    _disposed = true;
                }
            }
        }
    }
}
