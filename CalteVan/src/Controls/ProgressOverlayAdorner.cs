using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Media;

namespace CalteVan.Controls
{
    /// <summary>
    /// The inline form of the progress dialog (ProgressService with ProgressOptions.InlineHost):
    /// covers the host element with a dimmed layer and a card bound to the progress view model
    /// (title, message, bar and, when cancelable, a Cancel button).
    /// </summary>
    public sealed class ProgressOverlayAdorner : Adorner
    {
        private readonly Border _overlay;

        public ProgressOverlayAdorner(UIElement adornedElement, object viewModel) : base(adornedElement)
        {
            var title = new TextBlock { FontWeight = FontWeights.SemiBold, Margin = new Thickness(0, 0, 0, 6) };
            title.SetBinding(TextBlock.TextProperty, new Binding("Title"));

            var message = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 0, 0, 8) };
            message.SetBinding(TextBlock.TextProperty, new Binding("Message"));

            var bar = new ProgressBar { Height = 16 };
            bar.SetBinding(ProgressBar.IsIndeterminateProperty, new Binding("IsIndeterminate"));
            bar.SetBinding(RangeBase.MaximumProperty, new Binding("Maximum"));
            bar.SetBinding(RangeBase.ValueProperty, new Binding("ProgressValue"));

            var cancel = new Button { Content = "Cancel", MinWidth = 80, HorizontalAlignment = HorizontalAlignment.Right, Margin = new Thickness(0, 8, 0, 0) };
            cancel.SetBinding(ButtonBase.CommandProperty, new Binding("CancelCommand"));
            cancel.SetBinding(VisibilityProperty, new Binding("IsCancelable") { Converter = new BooleanToVisibilityConverter() });

            var card = new StackPanel { Margin = new Thickness(16), MinWidth = 320 };
            card.Children.Add(title);
            card.Children.Add(message);
            card.Children.Add(bar);
            card.Children.Add(cancel);

            _overlay = new Border
            {
                Background = new SolidColorBrush(Color.FromArgb(0x80, 0, 0, 0)),
                DataContext = viewModel,
                Child = new Border
                {
                    Background = SystemColors.WindowBrush,
                    BorderBrush = SystemColors.ActiveBorderBrush,
                    BorderThickness = new Thickness(1),
                    HorizontalAlignment = HorizontalAlignment.Center,
                    VerticalAlignment = VerticalAlignment.Center,
                    Child = card
                }
            };

            AddVisualChild(_overlay);
        }

        protected override int VisualChildrenCount => 1;

        protected override Visual GetVisualChild(int index) => _overlay;

        protected override Size MeasureOverride(Size constraint)
        {
            _overlay.Measure(AdornedElement.RenderSize);
            return AdornedElement.RenderSize;
        }

        protected override Size ArrangeOverride(Size finalSize)
        {
            _overlay.Arrange(new Rect(finalSize));
            return finalSize;
        }
    }
}
