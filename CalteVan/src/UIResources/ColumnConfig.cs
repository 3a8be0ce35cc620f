using System.Collections.ObjectModel;

namespace CalteVan.UIResources
{
    /// <summary>
    /// The columns of a dynamic DataGrid; DataGridDynamicColumns follows additions and removals.
    /// </summary>
    public class ColumnConfig
    {
        public ObservableCollection<Column> Columns { get; } = new ObservableCollection<Column>();

        public bool LastColumnFillsSpace { get; set; } = true;
    }
}
