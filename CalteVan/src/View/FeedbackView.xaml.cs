using CalteVan.UIResources;
using CalteVan.ViewModel;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.View
{
    public partial class FeedbackView : BaseWindow
    {
        #region 5.1Global Declarations
        #endregion

        #region 10.EventHandlers
        public FeedbackView()
        {
            //Init
            InitializeComponent();

            // Subscribe to ViewModel close requests whenever the DataContext changes.
            this.DataContextChanged += OnDataContextChanged;
        }

        /// <summary>
        /// The DataContext can be replaced at runtime. The handler moves the CloseRequested
        /// subscription so that only the current view model can close this window.
        /// </summary>
        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Unsubscribe from the previous VM (if any) to avoid leaks on DataContext swaps.
            if (e.OldValue is FeedbackViewModel oldVm)
            {
                // Without this, a replaced view model could still close the window and would keep
                // a reference to it through the event.
                oldVm.CloseRequested -= OnCloseRequested;
            }

            // Subscribe to the new VM (if any) so the VM can trigger a clean window close.
            if (e.NewValue is FeedbackViewModel newVm)
            {
                newVm.CloseRequested += OnCloseRequested;
            }
        }

        private void OnCloseRequested(object sender, EventArgs e)
        {
            // Closes the window when the VM requests it.
            Close();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
        #endregion
    }
}
