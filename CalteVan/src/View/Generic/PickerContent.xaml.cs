using System.Windows;
using CalteVan.ViewModel;

namespace CalteVan.View.Generic
{
    /// <summary>
    /// Interaction logic for PickerContent.xaml
    /// </summary>
    public partial class PickerContent
    {
        /// <summary>
        /// Defaults to true, so the header row shows unless turned off.
        /// </summary>
        public static readonly DependencyProperty ShowHeaderRowProperty =
            DependencyProperty.Register(
                nameof(ShowHeaderRow),
                typeof(bool),
                typeof(PickerContent),
                new PropertyMetadata(true));

        public bool ShowHeaderRow
        {
            get { return (bool)GetValue(ShowHeaderRowProperty); }
            set { SetValue(ShowHeaderRowProperty, value); }
        }

        #region Constructors and Destructors
        /// <summary>
        ///     Initializes a new instance of the <see cref="PickerContent"/> class.
        /// </summary>
        public PickerContent()
        {
            InitializeComponent();
            
            // Wire up the DataContextChanged event to load data when DataContext is set
            DataContextChanged += OnDataContextChanged;
        }

        /// <summary>
        ///     Handles DataContext changes and triggers data loading for the new ViewModel.
        /// </summary>
        private async void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Only ViewModelBase instances are loaded; clearing the DataContext or setting any
            // other type does nothing.
            if (e.NewValue is ViewModelBase viewModel)
            {
                // Runs on every DataContext change; async void means an exception here is not seen
                // by any caller.
                await viewModel.EnsureLoadedAsync(false);
            }
        }
        #endregion
    }
}
