using CalteVan.ViewModel;
using System.ComponentModel;
using System.Windows.Interop;
using CalteVan.UIResources;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.View
{
    /// <summary>
    /// Handles UI for Bulk Extract
    /// </summary>
    public partial class BulkExtractView : BaseWindow
    {
        public BulkExtractView() : base()
        {
            InitializeComponent();

            // Subscribe to visibility changes to release mouse capture
            this.IsVisibleChanged += OnIsVisibleChanged;
        }

        /// <summary>
        /// Checks ChangedButton, so only a left-button press on the header starts a window drag.
        /// </summary>
        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
            {
                DragMove();
            }
        }

        /// <summary>
        /// A hidden window can still hold mouse capture; releasing it keeps input going to the
        /// visible windows.
        /// </summary>
        private void OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue == false)
            {
                // Window is being hidden (not closed) - release mouse capture
                this.ReleaseMouseCapture();
            }
        }

        /// <summary>
        /// Base closing logic runs first, then capture is released and the visibility handler
        /// removed so the closed window no longer reacts.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            base.OnClosing(e);

            // Clean up: release mouse capture
            this.ReleaseMouseCapture();

            // Unsubscribe from events
            this.IsVisibleChanged -= OnIsVisibleChanged;
        }
    }
}
