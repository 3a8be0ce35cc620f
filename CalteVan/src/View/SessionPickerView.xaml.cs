/*
 * Code-behind for a BaseWindow dialog that loads its XAML and adds no further logic.
 */
using Microsoft.Extensions.Logging;
using CalteVan.UIResources;
using CalteVan.ViewModel;
using System.Windows.Controls;

namespace CalteVan.View
{
    public partial class SessionPickerView : BaseWindow
    {
        public SessionPickerView() : base()
        {
            InitializeComponent();
        }
    }
}
