/*
 * User-control code-behind with no logic beyond loading its markup in the constructor.
 */
using CalteVan.ViewModel.ConfigMgr;
using System.Windows.Controls;

namespace CalteVan.View.ConfigMgr
{
    public partial class ConfigMgrCategorySelectorContent : UserControl
    {
        public ConfigMgrCategorySelectorContent()
        {
            InitializeComponent();
        }
    }
}
