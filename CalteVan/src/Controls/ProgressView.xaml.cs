using System.Windows.Controls;
using CalteVan.ViewModel;

namespace CalteVan.Controls
{
    /// <summary>
    /// The body of the progress window: title, message, progress bar, details and Cancel, bound to
    /// a <see cref="ProgressViewModel"/>.
    /// </summary>
    public partial class ProgressView : UserControl
    {
        public ProgressView()
        {
            InitializeComponent();
        }

        /// <summary>The view model the control shows (its DataContext).</summary>
        public ProgressViewModel ViewModel => DataContext as ProgressViewModel;
    }
}
