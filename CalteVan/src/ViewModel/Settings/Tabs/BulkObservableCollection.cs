/*
 * Replaces a collection's whole contents with a slice of a source list, raising one Reset
 * notification instead of one event per cleared or added item.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;

namespace CalteVan.ViewModel.Settings.Tabs
{
    internal sealed class BulkObservableCollection<T> : ObservableCollection<T>
    {
        public void Reset(IList<T> source, int start, int end)
        {
            // Editing Items directly raises no change events; the single Reset below covers the
            // clear and every add. End is exclusive: start 50, end 100 copies 50 items.
            Items.Clear();
            for (int i = start; i < end; i++)
                Items.Add(source[i]);
            OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }
    }
}
