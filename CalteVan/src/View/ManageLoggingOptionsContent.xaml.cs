/*
 * Code-behind for a user control that only loads its XAML and adds no logic of its own.
 */
using CalteVan.UIResources;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Extensions.Logging.Abstractions;
using CalteVan.ViewModel;

namespace CalteVan.View
{
    public partial class ManageLoggingOptionsContent : UserControl
    {
        public ManageLoggingOptionsContent()
        {
            InitializeComponent();
        }
    }
}
