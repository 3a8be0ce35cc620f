using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Threading;
using VellaRix;

namespace TallaLin.Implementations
{
    public class MutexProvider : IDisposable
    {
        /// <summary>
        /// The Global\ prefix makes the name visible across all sessions on the machine.
        /// </summary>
        public const string VELVEREN_GLOBAL_SETTINGS_LOCK_MUTEXNAME = @"Global\VelverenSettingsLock";
        private readonly string _callerName;
        private readonly string _mutexName;
        private readonly int _timeout;
        private bool _disposed;
        private bool _ignoreMutex;
        private Mutex _mutex;
        private bool _released;

        /// <summary>
        ///     A helper class to provide cross process synchronization on global mutexes.
        /// </summary>
        /// <param name="mutexName">The name of the mutex must be retrieved from the MutexProvider static references</param>
        /// <param name="timeout">The amount of time to wait to obtain the mutex</param>
        /// <param name="callerName">An optional parameter to allow us to pass the current class or method name of the caller.</param>
        public MutexProvider(string mutexName, int timeout = 30000, [CallerMemberName] string callerName = null)
        {
            _callerName = callerName;
            _timeout = timeout;
            _mutexName = mutexName;

            PrepareMutex();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
                if (disposing && _mutex != null)
                {
                    // The mutex was waited on in PrepareMutex, so it is only released here. When the
                    // mutex is ignored or the wait timed out, _released is already true and the
                    // release is skipped.
                    if (!_released) Release();
                    _mutex.Dispose();
                }
            // Set after Release has run, because Release throws once _disposed is true. Later
            // Dispose calls do nothing.
            _disposed = true;
        }

        /// <summary>
        ///     This will attempt to open a new mutex. If the application is closed without disposing the class, a mutex can
        ///     remain open for a long time, causing us to wait some long timeout. If we weren't able to open the mutex, create a
        ///     new one.
        /// </summary>
        private bool PrepareMutex()
        {
            try
            {
                _mutex = Mutex.OpenExisting(_mutexName);
                _ignoreMutex = false;
                // A timed-out wait leaves the mutex unowned, so there is nothing to release.
                _released = !WaitOne();
            }
            catch
            {
                try
                {
                    // Not owned at creation, so ownership comes only from the WaitOne call below.
                    _mutex = new Mutex(false, _mutexName);
                    _ignoreMutex = false;
                    _released = !WaitOne();
                }
                catch (Exception e)
                {
                    // _released is true so Release never touches the mutex, and _ignoreMutex makes
                    // WaitOne return false without waiting.
                    _ignoreMutex = true;
                    _released = true;
                    Logger.WriteException(
                        "while creating a mutex requested by " + _callerName +
                        ". Operations will ignore mutex lock",
                        e);
                }
            }
            return _ignoreMutex == false;
        }

        private void Release()
        {
            if (_disposed) throw new ObjectDisposedException(nameof(MutexProvider));
            if (_mutex != null && _released == false)
                try
                {
                    // Mutex ownership belongs to a thread, so this must run on the thread that
                    // waited. Otherwise ApplicationException is thrown, and _released stays false.
                    _mutex.ReleaseMutex();
                    _released = true;
                }
                catch (ApplicationException e)
                {
                    Logger.WriteException("while releasing a mutex requested by " + _callerName +
                                          ". Mutex operations will timeout after 30 seconds until this lock mutex is released.",
                        e);
                }
        }

        private bool WaitOne()
        {
            if (_disposed) throw new ObjectDisposedException(nameof(MutexProvider));

            if (_ignoreMutex == false)
            {
                if (_mutex.WaitOne(_timeout, false) == false)
                {
                    Logger.Write(
                        "Mutex access requested by " + _callerName +
                        " but a timeout occurred while waiting for mutex to be released. ",
                        Logger.Severity.Errors);

                    return false;
                }
                return true;
            }
            Logger.Write("Currently ignoring mutex for " + _callerName + ".", Logger.Severity.Warning);
            return false;
        }

        /// <summary>
        /// Calls to this method are removed from builds without DEBUG defined.
        /// </summary>
        [Conditional("DEBUG")]
        private void LogMutexOperation([CallerMemberName] string operation = null)
        {
            Logger.Write(
                $"{_callerName} executing {operation} under mutex name {_mutexName}", Logger.Severity.Debug);
        }
    }
}
