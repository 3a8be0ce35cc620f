using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Lists the devices on which a scanned application was found.
    /// </summary>
    public partial class ManagedDeviceView : BaseWindow
    {
        public ManagedDeviceView()
        {
            InitializeComponent();
            // The view model loads the devices once the window is shown; a failure is shown to the user.
            ContentRendered += async (sender, e) =>
            {
                try
                {
                    await ((ViewModel.ViewModelBase)DataContext).LoadAsync();
                }
                catch (System.Exception ex)
                {
                    AlroRex.Helpers.ExceptionDisplayHelper.DisplayExceptionMessage(ex, contextMessage: "An error occurred while loading the devices.");
                }
            };
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
