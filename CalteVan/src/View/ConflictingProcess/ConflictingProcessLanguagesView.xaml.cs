using CalteVan.UIResources;
using CalteVan.ViewModel.ConflictingProcess;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using System.Windows.Threading;

namespace CalteVan.View.ConflictingProcess
{
    public partial class ConflictingProcessLanguagesView : BaseWindow
    {
        /// <summary>
        /// The view follows DataContext changes and unsubscribes on close so a view model that
        /// outlives the window does not keep raising focus requests into it.
        /// </summary>
        public ConflictingProcessLanguagesView()
        {
            InitializeComponent();
            DataContextChanged += OnDataContextChanged;
            Closed += OnClosed;
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e) => SafeDragMove(e);

        public ConflictingProcessLanguagesViewModel ViewModel => DataContext as ConflictingProcessLanguagesViewModel;

        /// <summary>
        /// Keeps the subscription to the view model's request to restore grid focus
        /// after a move in step with the current DataContext.
        /// </summary>
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.OldValue is ConflictingProcessLanguagesViewModel oldModel)
                oldModel.FocusAfterMoveRequested -= OnFocusAfterMoveRequested;

            if (e.NewValue is ConflictingProcessLanguagesViewModel newModel)
                newModel.FocusAfterMoveRequested += OnFocusAfterMoveRequested;
        }

        /// <summary>
        /// Detaches every handler this window attached, including its own, so nothing keeps the
        /// closed window reachable through the view model.
        /// </summary>
        private void OnClosed(object sender, EventArgs e)
        {
            if (ViewModel != null)
                ViewModel.FocusAfterMoveRequested -= OnFocusAfterMoveRequested;

            DataContextChanged -= OnDataContextChanged;
            Closed -= OnClosed;
        }

        private void OnFocusAfterMoveRequested(object sender, ConflictingProcessLanguagesViewModel.LanguageFocusEventArgs e)
        {
            // A request without arguments carries no grid or item, so there is nothing to restore.
            if (e == null)
                return;

            DataGrid grid = e.Grid == ConflictingProcessLanguagesViewModel.LanguageGrid.Available
                ? AvailableLanguagesDataGrid
                : SelectedLanguagesDataGrid;

            // Captured before queuing so the deferred call uses the values from this request.
            ConflictingProcessLanguagesViewModel.LanguageItem item = e.Item;

            // Restore the focus once pending work at input priority has run.
            Dispatcher.BeginInvoke(DispatcherPriority.Input, new Action(() => RestoreFocusAfterMove(grid, item)));
        }

        /// <summary>
        /// Skips hidden grids and never takes focus away from another control the user moved to
        /// inside this view.
        /// </summary>
        private void RestoreFocusAfterMove(DataGrid grid, ConflictingProcessLanguagesViewModel.LanguageItem item)
        {
            if (grid == null || !grid.IsVisible)
                return;

            if (KeyboardFocusIsOutside(grid))
                return;

            if (item != null && TryFocusRow(grid, item))
                return;

            // Nothing (or nothing any more) to keep selected - fall back to the grid itself.
            grid.Focus();
        }

        /// <summary>
        /// True when keyboard focus settled on another focusable element inside this view
        /// but outside the grid - for example on a filter box - so the grid
        /// must not steal focus back from it.
        /// </summary>
        private bool KeyboardFocusIsOutside(DataGrid grid)
        {
            DependencyObject focused = Keyboard.FocusedElement as DependencyObject;
            // Focus on nothing, on the window itself or on the grid counts as inside, so the grid
            // may take it.
            if (focused == null || ReferenceEquals(focused, this) || ReferenceEquals(focused, grid))
                return false;

            // IsAncestorOf needs a visual; focused content elements that are neither Visual nor
            // Visual3D are treated as inside.
            if (!(focused is Visual) && !(focused is Visual3D))
                return false;

            return IsAncestorOf(focused)
                   && !grid.IsAncestorOf(focused)
                   && KeyboardFocusRestorer.CanTakeFocus(focused as IInputElement);
        }

        /// <summary>
        /// Returns false when the row has no container even after scrolling, so the caller falls
        /// back to focusing the grid.
        /// </summary>
        private static bool TryFocusRow(DataGrid grid, ConflictingProcessLanguagesViewModel.LanguageItem item)
        {
            grid.ScrollIntoView(item);
            // Forces row generation now; with virtualization the container for the scrolled-to
            // item may not exist until layout runs.
            grid.UpdateLayout();

            DataGridRow row = grid.ItemContainerGenerator.ContainerFromItem(item) as DataGridRow;
            if (row == null)
                return false;

            // Sets the current cell on the first visible column so arrow keys continue from the
            // moved row; with no visible column the current cell is left unchanged.
            var firstVisibleColumn = grid.Columns.FirstOrDefault(c => c.Visibility == Visibility.Visible);
            if (firstVisibleColumn != null)
                grid.CurrentCell = new DataGridCellInfo(item, firstVisibleColumn);

            DataGridCell cell = FirstCellOf(row);
            bool gotFocus = cell != null ? cell.Focus() : row.Focus();

            // Focusing a cell directly does not reselect the row, so selection has to
            // follow the focus to keep the two together on the keyboard.
            if (gotFocus)
                DataGridSelectionBehavior.SelectRowUnderKeyboardFocus(grid, item);

            return gotFocus;
        }

        /// <summary>
        /// Depth-first search for the first DataGridCell below the row; returns null when the row
        /// template holds no cell.
        /// </summary>
        private static DataGridCell FirstCellOf(DependencyObject row)
        {
            int count = VisualTreeHelper.GetChildrenCount(row);
            for (int i = 0; i < count; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(row, i);
                if (child is DataGridCell cell)
                    return cell;

                DataGridCell nested = FirstCellOf(child);
                if (nested != null)
                    return nested;
            }

            return null;
        }
    }
}
