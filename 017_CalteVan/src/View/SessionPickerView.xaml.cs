using Microsoft.Extensions.Logging;
using RallaTix.CommonLibrary.Extension;
using RallaTix_Shared;
using CalteVan.UIResources;
using CalteVan.ViewModel;
using velveren.Core;
using System.Windows.Controls;

namespace CalteVan.View
{
    public partial class SessionPickerView : BaseWindow
    {
        /// <summary>
        /// Session picker window with no code-behind logic; its behaviour comes from XAML bindings
        /// and the data context.
        /// </summary>
        public SessionPickerView() : base()
        {
            InitializeComponent();
        }
    }
}
