using System.Windows;

namespace CalteVan.UIResources
{
    /// <summary>
    /// One column that DataGridDynamicColumns builds: its header, the bound field and how the cell
    /// shows it. A NaN StartingWidth leaves the width to the column's default.
    /// </summary>
    public class Column
    {
        public string Header { get; set; }

        public string DataField { get; set; }

        public CellType CellType { get; set; } = CellType.TextColumn;

        public ColumnDataType DataType { get; set; } = ColumnDataType.Text;

        public double StartingWidth { get; set; } = double.NaN;

        public double MinWidth { get; set; }

        public bool IsResizable { get; set; } = true;

        public bool IsReadOnly { get; set; } = true;

        public bool WrapText { get; set; }

        public Visibility Visibility { get; set; } = Visibility.Visible;

        public Thickness? CellPadding { get; set; }

        public string TrueText { get; set; }

        public string FalseText { get; set; }
    }
}
