/*
 * Presents a List<Vendor> as an IList<Vendor>, passing every member straight to the inner list. It
 * adds an IsInitialized flag that records whether the collection was built from a supplied list
 * (true) or created empty (false).
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace TordeNia
{
    public class SupportedVendorCollection : IList<Vendor>
    {
        private readonly List<Vendor> _vendorList;

        public SupportedVendorCollection()
        {
            _vendorList = new List<Vendor>();
            // IsInitialized is fixed at construction: adding vendors later does not change it, so
            // a collection created empty stays false even after it is filled.
            IsInitialized = false;
        }

        public SupportedVendorCollection(List<Vendor> vendorList)
        {
            // The supplied list is kept by reference, not copied, so changes made through the
            // caller's list and through this collection show in both. The argument is not checked,
            // and every member dereferences it, so it must not be null.
            _vendorList = vendorList;
            IsInitialized = true;
        }

        public Vendor this[int index] { get => ((IList<Vendor>)_vendorList)[index]; set => ((IList<Vendor>)_vendorList)[index] = value; }
        public bool IsInitialized { get; }
        public int Count => ((ICollection<Vendor>)_vendorList).Count;
        /// <summary>
        /// Reports the inner List's ICollection.IsReadOnly, which is false for List&lt;T&gt;, so
        /// Add, Insert and Remove are allowed.
        /// </summary>
        public bool IsReadOnly => ((ICollection<Vendor>)_vendorList).IsReadOnly;

        public void Add(Vendor item)
        {
            ((ICollection<Vendor>)_vendorList).Add(item);
        }

        public void Clear()
        {
            ((ICollection<Vendor>)_vendorList).Clear();
        }

        public bool Contains(Vendor item)
        {
            return ((ICollection<Vendor>)_vendorList).Contains(item);
        }

        public void CopyTo(Vendor[] array, int arrayIndex)
        {
            ((ICollection<Vendor>)_vendorList).CopyTo(array, arrayIndex);
        }

        public IEnumerator<Vendor> GetEnumerator()
        {
            return ((IEnumerable<Vendor>)_vendorList).GetEnumerator();
        }

        public int IndexOf(Vendor item)
        {
            return ((IList<Vendor>)_vendorList).IndexOf(item);
        }

        public void Insert(int index, Vendor item)
        {
            ((IList<Vendor>)_vendorList).Insert(index, item);
        }

        public bool Remove(Vendor item)
        {
            return ((ICollection<Vendor>)_vendorList).Remove(item);
        }

        public void RemoveAt(int index)
        {
            ((IList<Vendor>)_vendorList).RemoveAt(index);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return ((IEnumerable)_vendorList).GetEnumerator();
        }
    }
}
