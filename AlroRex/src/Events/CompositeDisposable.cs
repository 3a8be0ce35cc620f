/*
 * Collects disposables and disposes all of them together. Reset empties the set and keeps the
 * object usable, while Dispose empties it once and marks the object finished.
 */
using System;
using System.Collections.Concurrent;

namespace AlroRex.Events
{
    public class CompositeDisposable : IDisposable
    {
        private readonly ConcurrentBag<IDisposable> _disposables = new ConcurrentBag<IDisposable>();
        private bool _isDisposed;

        public void Add(IDisposable disposable)
        {
            if (disposable == null)
            {
                throw new ArgumentNullException("disposable");
            }

            // Anything added after disposal is disposed at once instead of being stored.
            if (_isDisposed)
            {
                disposable.Dispose();
                return;
            }

            _disposables.Add(disposable);
        }

        /// <summary>
        /// Disposes and removes every item taken so far but keeps accepting new ones. It throws
        /// once the object is disposed.
        /// </summary>
        public void Reset()
        {
            if (_isDisposed)
            {
                throw new ObjectDisposedException(nameof(CompositeDisposable));
            }

            while (_disposables.TryTake(out var item))
            {
                item.Dispose();
            }
        }

        public void Dispose()
        {
            if (_isDisposed)
            {
                return;
            }

            _isDisposed = true;
            while (_disposables.TryTake(out var item))
            {
                item.Dispose();
            }
        }
    }
}
