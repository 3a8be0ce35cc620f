/*
 * Contract for a selection host over an ICollectionView of ISelectable items. It selects by item,
 * by index or by index range, selects all or none, and tracks an anchor index and a filtered
 * count. It also has a persist/restore pair and raises an event when the selection is cleared.
 */
using CalteVan.Wrapper.Interfaces;
using System;
using System.ComponentModel;

namespace CalteVan.ViewModel
{
    public interface ISelectionHost
    {
        event EventHandler SelectionCleared;
        ICollectionView View { get; }

        void ClearSelection();

        void SelectSingle(ISelectable item);

        void Toggle(ISelectable item);

        void SelectRange(int start, int end);

        void SelectRangeAdditive(int start, int end);

        void SelectSingleAt(int index);

        int IndexOf(ISelectable item);

        int FilteredCount { get; }

        int SelectionAnchorIndex { get; set; }

        void PersistSelection();

        void RestoreSelection();

        void SelectAll();

        void SelectNone();
    }
}
