/*
 * Code-behind for an information dialog that lists items in a data grid and can forbid row
 * selection. If the DataContext implements IInformationDialogSelectionOptions with IsRowSelectable
 * false, each selection is cleared as soon as it is made.
 */
using System.Windows.Controls;
using System.Windows.Input;
using CalteVan.Behaviors;
using CalteVan.UIResources;
using CalteVan.ViewModel;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for InformationDialogView.xaml
    /// </summary>
    public partial class InformationDialogView : BaseWindow
    {
        public InformationDialogView() : base()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove throws when the left button is not pressed, so the drag only starts while
            // the button is still down.
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                DragMove();
            }
        }

        private void ItemsDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // UnselectAll raises SelectionChanged again with an empty selection, and the Count
            // check makes that second pass do nothing. A DataContext without the interface leaves
            // selection unrestricted.
            if (sender is DataGrid dataGrid && dataGrid.SelectedItems.Count > 0)
            {
                if (DataContext is IInformationDialogSelectionOptions dialogSelectionOptions)
                {
                    if (!dialogSelectionOptions.IsRowSelectable)
                    {
                        dataGrid.UnselectAll();
                    }
                }
            }
        }
    }
}
