/*
 * Code-behind for a user control that only loads its markup and adds no logic.
 */
using System.Windows.Controls;
using CalteVan.ViewModel.ConfigMgr;

namespace CalteVan.View.ConfigMgr
{
    public partial class ConfigMgrAppRetentionOptionsContent : UserControl
    {
        public ConfigMgrAppRetentionOptionsContent()
        {
            InitializeComponent();
        }
    }
}
