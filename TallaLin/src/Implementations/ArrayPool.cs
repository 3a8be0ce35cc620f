/*
 * Keeps one lazily created pool per element type that lends out arrays and takes them back,
 * reusing a free array that is long enough rather than making a new one. Rent and Return search
 * the same list under the same lock, and an array stays marked as rented from Rent until it is
 * passed to Return. Entries are never removed one at a time; only ClearPool empties the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TallaLin.Interfaces;

namespace TallaLin.Implementations
{
    public class ArrayPool<T> : IArrayPool<T> where T : new()
    {
        #region private fields

        /// <summary>
        /// Static fields of a generic class exist once per closed type, so ArrayPool&lt;int&gt; and
        /// ArrayPool&lt;string&gt; each have their own instance and their own locks.
        /// </summary>
        private static readonly object _lockSingleton = new object();
        private static readonly object _lockLeasing = new object();
        private static ArrayPool<T> _instance;
        /// <summary>
        /// Entries are kept in insertion order and never shrink in number except through ClearPool.
        /// </summary>
        private readonly List<ArrayPoolItem<T>> _arrayPool = new List<ArrayPoolItem<T>>();

        #endregion

        #region ctor

        private ArrayPool()
        {
        }

        #endregion

        #region public properties

        public int Count => _arrayPool.Count;
        public int CountRented => _arrayPool.Count(x => x.IsRented);

        public static ArrayPool<T> Shared
        {
            get
            {
                lock (_lockSingleton)
                {
                    if (_instance == null)
                    {
                        _instance = new ArrayPool<T>();
                    }

                    return _instance;
                }
            }
        }

        #endregion

        #region public methods

        public void ClearPool()
        {
            lock (_lockLeasing)
            {
                // Rented entries are dropped too, so a later Return of an array rented before the
                // clear throws InvalidOperationException.
                _arrayPool.Clear();
            }
        }

        public T[] Rent(int minimumLength)
        {
            // Zero is accepted: with minimumLength 0, any free entry of any length satisfies the
            // search below.
            if (minimumLength < 0)
            {
                throw new ArgumentException($"{minimumLength} is not a valid value for the length of an array of {nameof(T)}.", nameof(minimumLength));
            }

            lock (_lockLeasing)
            {
                // First fit, not best fit: if a 100-element array was added before a 10-element
                // one and both are free, Rent(4) gets the 100-element array. Callers must expect
                // an array longer than they asked for.
                var poolItem = _arrayPool.Find(x => x.Array.Length >= minimumLength && !x.IsRented);
                if (poolItem == null)
                {
                    poolItem = new ArrayPoolItem<T>(minimumLength);
                    _arrayPool.Add(poolItem);
                }

                poolItem.IsRented = true;

                return poolItem.Array;
            }
        }

        public void Return(T[] array)
        {
            lock (_lockLeasing)
            {
                // The arrays are matched by reference, so an equal but different array is
                // rejected. Returning an array twice just sets the flag to false again.
                var poolItem = _arrayPool.Find(x => x.Array == array) ??
                               throw new InvalidOperationException("The array does not belong to the pool.");

                poolItem.IsRented = false;
            }
        }
        #endregion
    }
}
