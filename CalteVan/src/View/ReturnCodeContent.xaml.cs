/*
 * Code-behind for a user control that, besides loading its XAML, exposes GridHeight as a bindable
 * dependency property with a default of 280.
 */
using System.Windows;
using System.Windows.Controls;
using CalteVan.Services;
using CalteVan.ViewModel;

namespace CalteVan.View
{
    public partial class ReturnCodeContent : UserControl
    {
        /// <summary>
        /// Gets or sets the grid height.
        /// </summary>
        public double GridHeight
        {
            get => (double)GetValue(GridHeightProperty);
            set => SetValue(GridHeightProperty, value);
        }

        /// <summary>
        /// As a dependency property, GridHeight can be bound or styled, and reading it with no
        /// value set returns 280.0.
        /// </summary>
        public static readonly DependencyProperty GridHeightProperty =
            DependencyProperty.Register(nameof(GridHeight), typeof(double), typeof(ReturnCodeContent),
                new PropertyMetadata(280.0));

        public ReturnCodeContent()
        {
            InitializeComponent();
        }
    }
}
