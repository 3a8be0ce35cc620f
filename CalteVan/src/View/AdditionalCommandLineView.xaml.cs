/*
 * Code-behind for a dialog derived from BaseWindow; its only added behavior lets the user move the
 * window by pressing on its header.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    public partial class AdditionalCommandLineView : BaseWindow
    {
        public AdditionalCommandLineView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
