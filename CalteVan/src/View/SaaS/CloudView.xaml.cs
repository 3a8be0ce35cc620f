/*
 * A UserControl that exposes two content slots, a top view and a bottom view, as dependency
 * properties so they can be bound or styled from XAML. Each slot also has its own row height and
 * margin property. It supplies a PaneAutomationPeer to UI automation.
 */
using CalteVan.Controls;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;

namespace CalteVan.View.SaaS
{
    /// <summary>
    /// Interaction logic for CloudView.xaml
    /// </summary>
    public partial class CloudView : UserControl
    {
        #region Dependency Properties
        /// <summary>
        /// The slot is typed as object, so it can take a view model, a control or any other
        /// content. With no metadata given, its default is null.
        /// </summary>
        public static readonly DependencyProperty TopViewProperty = DependencyProperty.Register(
        nameof(TopView),
        typeof(object),
        typeof(CloudView));

        public static readonly DependencyProperty BottomViewProperty = DependencyProperty.Register(
            nameof(BottomView),
            typeof(object),
            typeof(CloudView));

        /// <summary>
        /// Both row heights default to a star GridLength of 1. Star values are proportional, so in
        /// a Grid, rows at 1* and 2* would get one third and two thirds of the space.
        /// </summary>
        public static readonly DependencyProperty TopRowHeightProperty = DependencyProperty.Register(
    nameof(TopRowHeight),
    typeof(GridLength),
    typeof(CloudView),
    new PropertyMetadata(new GridLength(1, GridUnitType.Star)));


        public static readonly DependencyProperty BottomRowHeightProperty = DependencyProperty.Register(
            nameof(BottomRowHeight),
            typeof(GridLength),
            typeof(CloudView),
            new PropertyMetadata(new GridLength(1, GridUnitType.Star)));

        /// <summary>
        /// No metadata is given, so both margins start as the default Thickness, which is zero on
        /// every side.
        /// </summary>
        public static readonly DependencyProperty TopViewMarginProperty = DependencyProperty.Register(
            nameof(TopViewMargin),
            typeof(Thickness),
            typeof(CloudView));

        public static readonly DependencyProperty BottomViewMarginProperty = DependencyProperty.Register(
            nameof(BottomViewMargin),
            typeof(Thickness),
            typeof(CloudView));



        #endregion

        #region Properties
        /// <summary>
        /// These are CLR wrappers only. Bindings and styles set the dependency property directly,
        /// so any extra logic in these accessors would be skipped for those values.
        /// </summary>
        public object TopView
        {
            get => GetValue(TopViewProperty);
            set => SetValue(TopViewProperty, value);
        }

        public object BottomView
        {
            get => GetValue(BottomViewProperty);
            set => SetValue(BottomViewProperty, value);
        }

        public GridLength TopRowHeight
        {
            get { return (GridLength)GetValue(TopRowHeightProperty); }
            set { SetValue(TopRowHeightProperty, value); }
        }

        public GridLength BottomRowHeight
        {
            get { return (GridLength)GetValue(BottomRowHeightProperty); }
            set { SetValue(BottomRowHeightProperty, value); }
        }

        public Thickness TopViewMargin
        {
            get => (Thickness)GetValue(TopViewMarginProperty);
            set => SetValue(TopViewMarginProperty, value);
        }

        public Thickness BottomViewMargin
        {
            get => (Thickness)GetValue(BottomViewMarginProperty);
            set => SetValue(BottomViewMarginProperty, value);
        }

        #endregion

        public CloudView()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Returns a PaneAutomationPeer in place of the default UserControl peer, so automation
        /// clients see this control through that peer type.
        /// </summary>
        protected override AutomationPeer OnCreateAutomationPeer()
        {
            return new PaneAutomationPeer(this);
        }
    }
}
