/*
 * Carries three flags that describe a filter change. By default, selection-dependent filters are
 * checked and flag-dependent filters are not, unless the caller overrides them.
 */
using System;

namespace CalteVan.ViewModel.ProductTree
{
    public class FilterChangedEventArgs : EventArgs
    {
        public FilterChangedEventArgs(bool selectionOnly, bool checkSelectionDependentFilters = true, bool checkFlagDependentFilters = false)
        {
            SelectionOnly = selectionOnly;
            CheckSelectionDependentFilters = checkSelectionDependentFilters;
            CheckFlagDependentFilters = checkFlagDependentFilters;
        }

        public bool SelectionOnly { get; }
        public bool CheckSelectionDependentFilters { get; }
        public bool CheckFlagDependentFilters { get; }
    }
}
