/*
 * Keeps a replaceable CancellationTokenSource behind one lock: callers read the token, request
 * cancellation, or call Reset to get a fresh source. After Dispose the source is null, so reads
 * report cancelled and Reset returns without creating a new one.
 */
using System;
using System.Threading;

namespace TordeNia
{
    public class CancellationManager : IDisposable
    {
        private CancellationTokenSource _cancellationTokenSource;
        private readonly object _tokenLock;
        private bool _disposed;

        public CancellationManager()
        {
            _tokenLock = new object();
            _cancellationTokenSource = new CancellationTokenSource();
        }

        public bool IsCancellationRequested
        {
            get
            {
                lock (_tokenLock)
                {
                    // A null source is only possible after Dispose, and it reads as cancelled.
                    return _cancellationTokenSource?.IsCancellationRequested ?? true;
                }
            }
        }

        public CancellationToken CancellationToken
        {
            get
            {
                lock (_tokenLock)
                {
                    // A captured token stays tied to the source that was current at that moment,
                    // so it will not see a cancellation requested after Reset.
                    return _cancellationTokenSource?.Token ?? new CancellationToken(true);
                }
            }
        }

        public void RequestCancellation()
        {
            lock (_tokenLock)
            {
                _cancellationTokenSource?.Cancel();
            }
        }

        public void Reset()
        {
            lock (_tokenLock)
            {
                if (_disposed)
                {
                    return;
                }

                var oldTokenSource = _cancellationTokenSource;
                // The new source replaces the field before the old one is disposed, all under the
                // lock, so the token getter never hands out the token of a disposed source.
                _cancellationTokenSource = new CancellationTokenSource();
                oldTokenSource?.Dispose();
            }
        }

        public void Dispose()
        {
            try
            {
                lock (_tokenLock)
                {
                    _disposed = true;
                    _cancellationTokenSource?.Dispose();
                    _cancellationTokenSource = null;
                }
            }
            catch (Exception)
            {
                // Suppress exceptions in dispose method.
            }
        }
    }
}
