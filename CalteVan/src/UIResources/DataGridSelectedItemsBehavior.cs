using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace CalteVan.UIResources
{
    /// <summary>
    /// Keeps a DataGrid's selection and a view-model list in step in both directions through an
    /// attached property.
    /// </summary>
    public static class DataGridSelectedItemsBehavior
    {
        public static readonly DependencyProperty SelectedItemsProperty =
            DependencyProperty.RegisterAttached(
                "SelectedItems",
                typeof(IList),
                typeof(DataGridSelectedItemsBehavior),
                new PropertyMetadata(null, OnSelectedItemsChanged));

        private static bool _isUpdating = false;
        
        // Track all collections bound to DataGrids
        private static readonly Dictionary<INotifyCollectionChanged, DataGrid> _collectionToDataGridMap = 
            new Dictionary<INotifyCollectionChanged, DataGrid>();
        
        public static IList GetSelectedItems(DependencyObject obj)
        {
            return (IList)obj.GetValue(SelectedItemsProperty);
        }

        public static void SetSelectedItems(DependencyObject obj, IList value)
        {
            obj.SetValue(SelectedItemsProperty, value);
        }

        private static void OnSelectedItemsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is DataGrid dataGrid)
            {
                // Unsubscribe from old events and remove from tracking
                dataGrid.SelectionChanged -= DataGrid_SelectionChanged;
                
                if (e.OldValue is INotifyCollectionChanged oldCollection)
                {
                    oldCollection.CollectionChanged -= ObservableCollection_CollectionChanged;
                    // Each collection maps to one grid, so binding the same collection to a second
                    // grid redirects list-to-grid sync to that grid only.
                    _collectionToDataGridMap.Remove(oldCollection);
                }

                // Initialize the collection to an empty, non-null value if the new value is null
                // This prevents the XAML binding warning "value 'null' isn't valid for property 'SelectedItems'"
                if (e.NewValue == null)
                {
                    // Setting the property again re-enters this handler with the new collection,
                    // which does the subscribing; this pass then hooks SelectionChanged a second
                    // time, and only the unhook at the top of the next change undoes one of them.
                    SetSelectedItems(dataGrid, new ObservableCollection<object>());
                }
                
                // Get the (possibly new empty) collection
                IList newCollection = GetSelectedItems(dataGrid);
                if (newCollection != null)
                {
                    // Subscribe to new events
                    dataGrid.SelectionChanged += DataGrid_SelectionChanged;
                    // A plain IList only receives grid selections; changes made to it are not
                    // pushed back to the grid.
                    if (e.NewValue is INotifyCollectionChanged observableCollection)
                    {
                        // Map this collection to its DataGrid and enable collection-to-UI sync
                        _collectionToDataGridMap[observableCollection] = dataGrid;
                        observableCollection.CollectionChanged += ObservableCollection_CollectionChanged;
                    }

                    // Sync initial state
                    SyncCollectionToDataGrid(dataGrid);
                }
            }
        }

        /// <summary>
        /// Ignores changes raised while the grid is writing the list, which would otherwise queue a
        /// sync back to the grid.
        /// </summary>
        private static void ObservableCollection_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (_isUpdating)
                return;

            // Find the DataGrid associated with this collection and sync back
            if (sender is INotifyCollectionChanged collection && 
                _collectionToDataGridMap.TryGetValue(collection, out DataGrid dataGrid))
            {
                SyncCollectionToDataGrid(dataGrid);
            }
        }

        private static void SyncCollectionToDataGrid(DataGrid dataGrid)
        {
            if (dataGrid == null)
            {
                return;
            }

            IList bound = GetSelectedItems(dataGrid);

            if (bound == null)
            {
                return;
            }

            // Use Dispatcher.BeginInvoke to ensure this runs on the UI thread after all binding updates complete
            dataGrid.Dispatcher.BeginInvoke(new Action(() =>
            {
                // A sync queued before a grid-driven update finished is dropped rather than run
                // mid-update, so the grid selection may lag the list until its next change.
                if (_isUpdating) return;
                _isUpdating = true;
                try
                {
                    // Clearing and refilling SelectedItems raises SelectionChanged; without
                    // unhooking, each step would rewrite the bound list from a partial selection.
                    dataGrid.SelectionChanged -= DataGrid_SelectionChanged; // Temporarily unsubscribe
                    dataGrid.SelectedItems.Clear();

                    // An empty list leaves the grid with no selection, and a value added twice is
                    // selected once.
                    foreach (object item in bound)
                    {
                        // Only add to SelectedItems collection if the item is actually present in the UI's Items source
                        if (dataGrid.Items.Contains(item))
                        {
                            dataGrid.SelectedItems.Add(item);
                        }
                        // Note: We do not remove items from the bound collection if they are not in the UI Items source.
                        // This prevents the collection from being wiped out when the UI source is initially empty.
                    }
                }
                finally
                {
                    dataGrid.SelectionChanged += DataGrid_SelectionChanged; // Resubscribe
                    _isUpdating = false;
                }
            }), System.Windows.Threading.DispatcherPriority.DataBind);
        }

        private static void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (_isUpdating)
                return;

            if (sender is DataGrid dataGrid)
            {
                // Only update the bound collection when the user explicitly interacts with the DataGrid
                IList bound = GetSelectedItems(dataGrid);

                if (bound == null)
                {
                    return;
                }

                // One static flag covers every grid, so while any grid is being written no other
                // grid's handlers run either.
                _isUpdating = true;
                try
                {
                    // The list is rebuilt in the grid's selection order, so order and duplicates
                    // the view model had are not kept. A fixed-size or read-only list throws here.
                    bound.Clear();
                    foreach (object item in dataGrid.SelectedItems)
                    {
                        bound.Add(item);
                    }
                }
                finally
                {
                    _isUpdating = false;
                }
            }
        }
    }
}
