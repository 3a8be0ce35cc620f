/*
 * Two pieces of timeline drawing live here: a converter that turns a series index into one of five
 * brushes, and a FrameworkElement that renders a horizontally scrolled timeline. Changes to Chart,
 * Hours or width call RebuildLayout, which builds a SyncTimelineLayout into _layout and publishes
 * ScrollableWidth and CanScroll. OnRender draws from that layout and fills _hits with hover
 * rectangles in unscrolled chart coordinates. OnMouseMove searches _hits and opens a popup tip. A
 * layout must exist before anything is drawn, and HorizontalOffset is always coerced into the
 * range from zero to ScrollableWidth.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;
using CalteVan.ViewModel;

namespace CalteVan.View
{
    /// <summary>Maps a series index to its brush, adding an "other" lane.</summary>
    public sealed class TimelineColorConverter : IValueConverter
    {
        /// <summary>Series zero brush.</summary>
        public Brush Brush0 { get; set; }

        /// <summary>Series one brush.</summary>
        public Brush Brush1 { get; set; }

        /// <summary>Series two brush.</summary>
        public Brush Brush2 { get; set; }

        /// <summary>Series three brush.</summary>
        public Brush Brush3 { get; set; }

        /// <summary>Brush for the "other" lane.</summary>
        public Brush OtherBrush { get; set; }

        /// <inheritdoc />
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Non-integer values, null included, fall through to Brush0.
            if (value is int i)
            {
                // Index 4 is the "other" lane and is checked before the modulo; otherwise it would
                // wrap to 0. If OtherBrush is unset, Brush0 is used instead.
                if (i == 4)
                    return OtherBrush ?? Brush0;

                // Other indices wrap over four series. For example, 5 gives 1 and Brush1, -2 gives
                // 2 and Brush2, and 8 gives 0 and Brush0.
                switch (Math.Abs(i) % 4)
                {
                    case 1: return Brush1;
                    case 2: return Brush2;
                    case 3: return Brush3;
                    default: return Brush0;
                }
            }

            return Brush0;
        }

        /// <inheritdoc />
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The converter only works one way; DoNothing leaves the binding source unchanged.
            return Binding.DoNothing;
        }
    }

    /// <summary>
    /// Timeline canvas: everything is drawn on one DrawingContext (no per bar UIElements), scrolled
    /// with a single translate transform. Markers are bars, ellipses or pills rendered in the owning
    /// item's colour. Hit testing uses the markers the context just drew, so hover stays in step
    /// with what is on screen.
    /// </summary>
    public sealed class TimelineChartView : FrameworkElement
    {
        /// <summary>Height of the day header, in device independent pixels.</summary>
        public const double HeaderHeight = 24.0;

        /// <summary>Height of a product group strip.</summary>
        public const double GroupHeight = 22.0;

        /// <summary>Height of a product software update lane.</summary>
        public const double LaneHeight = 36.0;

        /// <summary>
        /// Height of past and running bars. Their hover rectangles are 16 tall, so they are easier
        /// to hit than the drawn bar.
        /// </summary>
        const double BarHeight = 10.0;
        /// <summary>
        /// Height of cluster pills. It is also the distance from a lane's top to its marker centre
        /// line, and the top of the now line.
        /// </summary>
        const double PillHeight = 18.0;
        /// <summary>
        /// Margin around the tip content. ShowTip adds or subtracts it from the popup offsets so
        /// the visible content, not the margin, lines up with the marker.
        /// </summary>
        const double TipMargin = 16.0;
        /// <summary>
        /// Space between a marker and its tip.
        /// </summary>
        const double TipGap = 10.0;

        /// <summary>
        /// The popup is registered as a logical child (see LogicalChildren) so resource lookups
        /// from the tip template can walk up through this element.
        /// </summary>
        readonly Popup _popup;
        readonly ContentPresenter _presenter;
        /// <summary>
        /// Hover targets in the order they were drawn, in chart coordinates before scrolling.
        /// OnRender fills this list and OnMouseMove reads it.
        /// </summary>
        readonly List<KeyValuePair<Rect, SyncTimelineTip>> _hits = new List<KeyValuePair<Rect, SyncTimelineTip>>();

        /// <summary>
        /// Null when there is no chart or the width is zero or less; OnRender then draws only its
        /// transparent background.
        /// </summary>
        SyncTimelineLayout _layout;
        /// <summary>
        /// The tip currently open, so ShowTip can skip re-measuring when the same tip is hovered
        /// again.
        /// </summary>
        SyncTimelineTip _shownTip;
        /// <summary>
        /// Width the last layout was built for; -1 before the first build.
        /// </summary>
        double _layoutWidth = -1;

        public TimelineChartView()
        {
            // Everything is drawn shifted by the scroll offset, so clipping keeps off-view content
            // from painting outside the element.
            ClipToBounds = true;
            Focusable = false;

            _presenter = new ContentPresenter { Margin = new Thickness(TipMargin) };
            // The popup takes no mouse input, so the pointer stays over the chart while a tip is
            // shown. Relative placement makes its offsets relative to this element.
            _popup = new Popup
            {
                AllowsTransparency = true,
                Placement = PlacementMode.Relative,
                PlacementTarget = this,
                IsHitTestVisible = false,
                Child = _presenter
            };
            // Paired with the LogicalChildren override, which reports the same popup.
            AddLogicalChild(_popup);
        }

        /// <summary>Chart to draw.</summary>
        public static readonly DependencyProperty ChartProperty = DependencyProperty.Register(
            nameof(Chart),
            typeof(SyncTimelineChart),
            typeof(TimelineChartView),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsMeasure, OnLayoutInputChanged));

        /// <summary>The chart to draw.</summary>
        public SyncTimelineChart Chart
        {
            get { return (SyncTimelineChart)GetValue(ChartProperty); }
            set { SetValue(ChartProperty, value); }
        }

        /// <summary>Number of hours the timeline spans.</summary>
        public static readonly DependencyProperty HoursProperty = DependencyProperty.Register(
            nameof(Hours),
            typeof(int),
            typeof(TimelineChartView),
            new FrameworkPropertyMetadata(168, OnHoursChanged));

        /// <summary>Number of hours the timeline spans.</summary>
        public int Hours
        {
            get { return (int)GetValue(HoursProperty); }
            set { SetValue(HoursProperty, value); }
        }

        /// <summary>Horizontal scroll position in pixels, shared with the header scrollbar.</summary>
        public static readonly DependencyProperty HorizontalOffsetProperty = DependencyProperty.Register(
            nameof(HorizontalOffset),
            typeof(double),
            typeof(TimelineChartView),
            new FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender | FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnOffsetChanged, CoerceOffset));

        /// <summary>Horizontal scroll position in pixels.</summary>
        public double HorizontalOffset
        {
            get { return (double)GetValue(HorizontalOffsetProperty); }
            set { SetValue(HorizontalOffsetProperty, value); }
        }

        /// <summary>Tip template, data context is the tip model.</summary>
        public static readonly DependencyProperty TipTemplateProperty = DependencyProperty.Register(
            nameof(TipTemplate),
            typeof(DataTemplate),
            typeof(TimelineChartView),
            new PropertyMetadata(null, (d, e) => ((TimelineChartView)d)._presenter.ContentTemplate = (DataTemplate)e.NewValue));

        /// <summary>Tip template, data context is the tip model.</summary>
        public DataTemplate TipTemplate
        {
            get { return (DataTemplate)GetValue(TipTemplateProperty); }
            set { SetValue(TipTemplateProperty, value); }
        }

        /// <summary>
        /// Set only from RebuildLayout.
        /// </summary>
        static readonly DependencyPropertyKey ScrollableWidthKey = DependencyProperty.RegisterReadOnly(
            nameof(ScrollableWidth),
            typeof(double),
            typeof(TimelineChartView),
            new PropertyMetadata(0.0));

        /// <summary>Pixels that do not fit in the actual width.</summary>
        public static readonly DependencyProperty ScrollableWidthProperty = ScrollableWidthKey.DependencyProperty;

        /// <summary>Pixels that do not fit in the actual width.</summary>
        public double ScrollableWidth
        {
            get { return (double)GetValue(ScrollableWidthProperty); }
        }

        static readonly DependencyPropertyKey CanScrollKey = DependencyProperty.RegisterReadOnly(
            nameof(CanScroll),
            typeof(bool),
            typeof(TimelineChartView),
            new PropertyMetadata(false));

        /// <summary>Whether the chart is wider than its viewport.</summary>
        public static readonly DependencyProperty CanScrollProperty = CanScrollKey.DependencyProperty;

        /// <summary>Whether the chart is wider than its viewport.</summary>
        public bool CanScroll
        {
            get { return (bool)GetValue(CanScrollProperty); }
        }

        /// <summary>Layout of the current chart, for step by step selection.</summary>
        internal SyncTimelineLayout CurrentLayout
        {
            get { return _layout; }
        }

        /// <summary>Height of everything the chart draws, header included.</summary>
        public static double GetContentHeight(SyncTimelineChart chart)
        {
            // Example: the header is 24. With two rows where only the first starts a group, the
            // height is 24 + (22 + 36) + 36 = 118. A null chart gives 24.
            var height = HeaderHeight;
            if (chart != null)
                foreach (var row in chart.Rows)
                    height += (row.IsGroupStart ? GroupHeight : 0.0) + LaneHeight;
            return height;
        }

        protected override IEnumerator LogicalChildren
        {
            // Reports only the tip popup.
            get { return new object[] { _popup }.GetEnumerator(); }
        }

        protected override Size MeasureOverride(Size availableSize)
        {
            // Desired width is zero so the single star column fits the viewport rather
            // than widening with the timeline. Height is the content, so rows stay in
            // step with the labels column in the shared scrolling grid.
            return new Size(0, GetContentHeight(Chart));
        }

        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            // Only width changes rebuild, because marker x positions depend on the width. A height
            // change reuses the existing layout.
            if (sizeInfo.WidthChanged)
                RebuildLayout();
        }

        protected override void OnMouseMove(System.Windows.Input.MouseEventArgs e)
        {
            base.OnMouseMove(e);

            var point = e.GetPosition(this);
            // Hit rectangles were recorded under a translate of minus the offset, so the scroll
            // offset is added back to the mouse x.
            var chartPoint = new Point(point.X + HorizontalOffset, point.Y);

            // The search goes from the end because later entries were drawn on top. The now badge
            // is added last, so it wins over markers beneath it.
            for (var i = _hits.Count - 1; i >= 0; i--)
            {
                if (!_hits[i].Key.Contains(chartPoint))
                    continue;

                ShowTip(_hits[i].Value, _hits[i].Key);
                return;
            }

            HideTip();
        }

        protected override void OnMouseLeave(System.Windows.Input.MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            HideTip();
        }

        protected override void OnRender(DrawingContext dc)
        {
            // Cleared on every render so rectangles from an earlier scroll position or layout
            // never produce tips. An early return leaves no hover targets.
            _hits.Clear();

            var width = ActualWidth;
            var height = ActualHeight;

            // Give the control a render bound even when there is nothing to draw.
            dc.DrawRectangle(Brushes.Transparent, null, new Rect(0, 0, width, height));

            var layout = _layout;
            if (layout == null || layout.Lanes.Count == 0 || width <= 0)
                return;

            var offset = HorizontalOffset;
            // Device scale for FormattedText, so text renders sharply at the current DPI.
            var dpi = VisualTreeHelper.GetDpi(this).PixelsPerDip;
            // Fonts, sizes and brushes are resolved from resources on each render, each with a
            // fallback, so a theme change shows on the next render.
            var typeface = new Typeface(FindResource<FontFamily>("Poppins") ?? SystemFonts.MessageFontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal);
            var bold = new Typeface(typeface.FontFamily, FontStyles.Normal, FontWeights.SemiBold, FontStretches.Normal);
            var fontSize = FindResourceValue("FontSizeCompact", 11.0);

            var border = FindBrush("BorderBrush", Brushes.Gray);
            var primaryText = FindBrush("PrimaryTextBrush", Brushes.White);
            var secondaryText = FindBrush("SecondaryTextBrush", Brushes.LightGray);
            var panel = FindBrush("PanelBackgroundBrush", Brushes.Black);
            var accent = FindBrush("AccentBrush", Brushes.SeaGreen);
            var accentText = FindBrush("AccentForegroundBrush", Brushes.White);
            var warning = FindBrush("WarningBrush", Brushes.Gold);
            var success = FindBrush("SuccessBrush", Brushes.Green);
            var error = FindBrush("ErrorBrush", Brushes.Red);
            // With no stripe resource, running bars get no stripe overlay.
            var stripe = FindBrush("RunningStripeBrush", null);

            // From here until the Pop at the end of this method, drawing is in chart coordinates.
            // viewLeft and viewRight bound the visible slice.
            dc.PushTransform(new TranslateTransform(-offset, 0));

            var viewLeft = offset;
            var viewRight = offset + width;

            // Past time is dimmed, the future is not.
            if (layout.NowX > viewLeft)
            {
                // The brush is cloned so the opacity change does not touch the shared resource
                // brush. The shaded area runs from viewLeft to the earlier of NowX and viewRight.
                var past = secondaryText.Clone();
                past.Opacity = 0.06;
                dc.DrawRectangle(past, null, new Rect(viewLeft, 0, Math.Min(layout.NowX, viewRight) - viewLeft, height));
            }

            // The now badge is measured here so header labels can avoid it; it is drawn last.
            var nowVisible = layout.NowX >= viewLeft - 20 && layout.NowX <= viewRight + 20;
            var nowLabel = nowVisible ? Text("Now", bold, 10, accentText, dpi) : null;
            // The badge has 4 pixels of padding on each side of the label and sits 3 pixels below
            // the top.
            var nowBadge = nowVisible
                ? new Rect(layout.NowX - nowLabel.Width / 2 - 4, 3, nowLabel.Width + 8, nowLabel.Height)
                : Rect.Empty;

            // Midnight ticks get a full strength line, other ticks a faint one.
            var gridPen = new Pen(border, 1) { Brush = WithOpacity(border, 0.35) };
            var midnightPen = new Pen(border, 1);

            foreach (var tick in layout.Ticks)
            {
                // The 120 pixel allowance on the left keeps labels drawn when their tick is just
                // off view but the label, which extends to the right, is still visible.
                if (tick.X < viewLeft - 120 || tick.X > viewRight)
                    continue;

                // Rounding and adding 0.5 centres the 1 pixel line on a device pixel so it draws
                // crisp instead of blurred over two pixels.
                var x = Math.Round(tick.X) + 0.5;
                dc.DrawLine(tick.IsMidnight ? midnightPen : gridPen, new Point(x, HeaderHeight), new Point(x, height));

                var label = Text(tick.Label, tick.IsMidnight ? bold : typeface, fontSize, tick.IsMidnight ? primaryText : secondaryText, dpi);
                var rect = new Rect(tick.X + 4, (HeaderHeight - label.Height) / 2, label.Width, label.Height);
                // Tick labels that would overlap the now badge are not drawn.
                if (nowBadge.IsEmpty || !rect.IntersectsWith(nowBadge))
                    dc.DrawText(label, rect.TopLeft);
            }

            var headerPen = new Pen(border, 1);
            // The offset of -0.5 puts this 1 pixel line on a pixel centre, just above the first
            // lane.
            dc.DrawLine(headerPen, new Point(viewLeft, HeaderHeight - 0.5), new Point(viewRight, HeaderHeight - 0.5));

            var lanePen = new Pen(WithOpacity(border, 0.5), 1);
            double top = HeaderHeight;

            // top grows by the same group and lane heights as GetContentHeight, so lane positions
            // match the measured height.
            foreach (var lane in layout.Lanes)
            {
                if (lane.Row.IsGroupStart)
                    top += GroupHeight;

                var mid = top + PillHeight;

                foreach (var marker in lane.Markers)
                {
                    // Markers more than 20 pixels outside the view are skipped and get no hover
                    // target.
                    if (marker.X + marker.Width < viewLeft - 20 || marker.X > viewRight + 20)
                        continue;

                    // This applies the same mapping as TimelineColorConverter. For example,
                    // ColorIndex 6 becomes 2 and looks up "TimelineBar2Brush", falling back to the
                    // accent brush.
                    var colorIndex = marker.ColorIndex == 4 ? 4 : Math.Abs(marker.ColorIndex) % 4;
                    var series = FindBrush("TimelineBar" + colorIndex + "Brush", accent);

                    var hit = DrawMarker(dc, marker, mid, series, panel, warning, success, error, stripe, bold, dpi);

                    if (marker.Tip != null)
                    {
                        // The target grows by 3 pixels on each side horizontally and 4 vertically.
                        // Markers without a tip cannot be hovered.
                        hit.Inflate(3, 4);
                        _hits.Add(new KeyValuePair<Rect, SyncTimelineTip>(hit, marker.Tip));
                    }
                }

                // Drawn after the lane's markers and placed from viewRight, so the text stays
                // pinned 8 pixels from the visible right edge while scrolling. Its panel backing
                // hides markers underneath.
                if (!string.IsNullOrEmpty(lane.NextText))
                {
                    var label = Text(lane.NextText, typeface, fontSize, secondaryText, dpi);
                    var x = viewRight - label.Width - 8;
                    dc.DrawRectangle(panel, null, new Rect(x - 6, mid - label.Height / 2, label.Width + 14, label.Height));
                    dc.DrawText(label, new Point(x, mid - label.Height / 2));
                }

                // The lane separator sits at the new top, shifted by -0.5 for a crisp line.
                top += LaneHeight;
                dc.DrawLine(lanePen, new Point(viewLeft, top - 0.5), new Point(viewRight, top - 0.5));
            }

            // Drawn last, over the grid, date boundaries and lane labels.
            if (nowVisible)
            {
                // The now line runs from PillHeight down to the bottom, under the badge.
                var bar = new Rect(layout.NowX - 1, PillHeight, 2, height - PillHeight);
                dc.DrawRectangle(accent, null, bar);
                dc.DrawRoundedRectangle(accent, null, nowBadge, 3, 3);
                dc.DrawText(nowLabel, new Point(nowBadge.X + 4, nowBadge.Y));

                // One target covers both the badge and the line, and it is added last so it takes
                // priority in OnMouseMove.
                var tipHit = Rect.Union(nowBadge, bar);
                tipHit.Inflate(3, 4);
                _hits.Add(new KeyValuePair<Rect, SyncTimelineTip>(tipHit, NowTip(layout.NowLocal)));
            }

            // Matches the PushTransform above.
            dc.Pop();
        }

        static Rect DrawMarker(DrawingContext dc, SyncTimelineMarker marker, double mid, Brush series, Brush panel, Brush warning, Brush success, Brush error, Brush stripe, Typeface bold, double dpi)
        {
            // Circles are drawn with a radius of half this value, so markers are 12 pixels across
            // and their hover rectangles are 12 by 12.
            const double radius = 12.0;
            var centerX = marker.X + marker.Width / 2;
            var conflictPen = marker.HasConflict
                ? new Pen(warning, 2)
                : null;

            switch (marker.Kind)
            {
                case SyncTimelineMarkerKind.Past:
                case SyncTimelineMarkerKind.Running:
                {
                    // A minimum width of 1 keeps zero-length runs visible.
                    var rect = new Rect(marker.X, mid - BarHeight / 2, Math.Max(1, marker.Width), BarHeight);
                    var running = marker.Kind == SyncTimelineMarkerKind.Running;

                    // Past bars are drawn at 70% opacity and running bars at full strength. A
                    // conflict adds a 2 pixel warning outline.
                    dc.DrawRoundedRectangle(running ? series : WithOpacity(series, 0.7), conflictPen, rect, 3, 3);

                    if (running && stripe != null)
                        dc.DrawRoundedRectangle(stripe, null, rect, 3, 3);

                    // A 3 pixel wide, 16 pixel tall status tick at the bar's right end, using the
                    // success or error brush.
                    if (!running)
                        dc.DrawRectangle(marker.Succeeded ? success : error, null, new Rect(rect.Right - 3, mid - 8, 3, 16));

                    return new Rect(rect.X, mid - 8, rect.Width, 16);
                }

                case SyncTimelineMarkerKind.Cluster:
                {
                    var text = Text(marker.CountText, bold, 10, Brushes.White, dpi);
                    // The pill is at least as wide as it is tall, so short counts give a circle.
                    // For example, text 20 wide gives a pill 30 wide.
                    var width = Math.Max(PillHeight, text.Width + 10);
                    var rect = new Rect(centerX - width / 2, mid - PillHeight / 2, width, PillHeight);

                    // Without a conflict, a 2 pixel outline in the panel colour is drawn instead
                    // of the warning outline.
                    dc.DrawRoundedRectangle(series, conflictPen ?? new Pen(panel, 2), rect, 9, 9);
                    dc.DrawText(text, new Point(centerX - text.Width / 2, mid - text.Height / 2));

                    return rect;
                }

                case SyncTimelineMarkerKind.Waiting:
                case SyncTimelineMarkerKind.Skipped:
                case SyncTimelineMarkerKind.Queued:
                {
                    // Hollow circles filled with the panel colour. A conflict swaps the series
                    // outline for the warning colour.
                    var pen = new Pen(marker.HasConflict ? warning : series, 2);

                    if (marker.Kind == SyncTimelineMarkerKind.Queued)
                        pen.DashStyle = new DashStyle(new[] { 1.5, 1.0 }, 0);

                    // This must be paired with the Pop below, or the reduced opacity would carry
                    // over to everything drawn afterwards.
                    if (marker.Kind == SyncTimelineMarkerKind.Skipped)
                        dc.PushOpacity(0.4);

                    // The radius is 5 rather than 6 so the 2 pixel pen stays inside the 12 pixel
                    // footprint.
                    dc.DrawEllipse(panel, pen, new Point(centerX, mid), radius / 2 - 1, radius / 2 - 1);

                    if (marker.Kind == SyncTimelineMarkerKind.Skipped)
                        dc.Pop();

                    return new Rect(centerX - radius / 2, mid - radius / 2, radius, radius);
                }

                default:
                    dc.DrawEllipse(series, conflictPen ?? new Pen(panel, 2), new Point(centerX, mid), radius / 2, radius / 2);
                    return new Rect(centerX - radius / 2, mid - radius / 2, radius, radius);
            }
        }

        void ShowTip(SyncTimelineTip tip, Rect target)
        {
            // Skipping here stops the tip from being re-measured and moved on every mouse move
            // over the same marker.
            if (ReferenceEquals(tip, _shownTip) && _popup.IsOpen)
                return;

            _shownTip = tip;
            _presenter.Content = tip;

            // Measuring with unlimited space gives the tip's natural size before it is placed.
            _presenter.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            var size = _presenter.DesiredSize;

            // Centered on the marker, kept on the visible part of the chart, above it unless that is off screen.
            var x = target.X - HorizontalOffset + target.Width / 2 - size.Width / 2;
            // Example: with ActualWidth 400 and a tip 200 wide, x is clamped to the range -16 to
            // 216, allowing for the presenter margin.
            x = Math.Max(-TipMargin, Math.Min(ActualWidth - size.Width + TipMargin, x));

            var y = target.Y - size.Height - TipGap + TipMargin;
            // If the content's top would be above the top of the screen, the tip is placed below
            // the target instead.
            if (PointToScreenSafe(y + TipMargin) < 0)
                y = target.Bottom + TipGap - TipMargin;

            _popup.HorizontalOffset = x;
            _popup.VerticalOffset = y;
            _popup.IsOpen = true;
        }

        double PointToScreenSafe(double y)
        {
            try
            {
                // With no presentation source the element is not in a window, so 0 is returned and
                // the tip stays above.
                return PresentationSource.FromVisual(this) == null ? 0 : PointToScreen(new Point(0, y)).Y;
            }
            catch (InvalidOperationException)
            {
                return 0;
            }
        }

        void HideTip()
        {
            // Clearing this lets the same tip open again on the next hover.
            _shownTip = null;
            _popup.IsOpen = false;
        }

        void RebuildLayout()
        {
            // Hit rectangles are about to become stale, so any open tip is closed first.
            HideTip();

            var width = ActualWidth;
            _layoutWidth = width;

            _layout = Chart != null && width > 0
                ? SyncTimelineLayout.Build(Chart, Hours, width, null)
                : null;

            // Example: a layout 1680.7 wide in a 400 pixel view gives Floor(1280.7) = 1280
            // scrollable pixels.
            var scrollable = _layout == null ? 0.0 : Math.Max(0, Math.Floor(_layout.Width - width));
            SetValue(ScrollableWidthKey, scrollable);
            SetValue(CanScrollKey, scrollable > 0);

            // The chart has no scrollbar of its own, only these properties for the header bar to drive.
            CoerceValue(HorizontalOffsetProperty);
            InvalidateVisual();
        }

        static void OnLayoutInputChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((TimelineChartView)d).RebuildLayout();
        }

        static void OnHoursChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var view = (TimelineChartView)d;
            view.RebuildLayout();
            // Reset after the rebuild so coercion uses the new ScrollableWidth.
            view.HorizontalOffset = 0;
        }

        static void OnOffsetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((TimelineChartView)d).HideTip();
        }

        static object CoerceOffset(DependencyObject d, object value)
        {
            var scrollable = ((TimelineChartView)d).ScrollableWidth;
            var offset = (double)value;
            // Example: with 1280 scrollable, 1500 becomes 1280, -5 becomes 0, and NaN becomes 0.
            return double.IsNaN(offset) ? 0.0 : Math.Max(0, Math.Min(scrollable, offset));
        }

        static SyncTimelineTip NowTip(DateTime nowLocal)
        {
            // A new instance is made on every render, so ShowTip treats the now tip as new after
            // each redraw and positions it again.
            return new SyncTimelineTip
            {
                Title = "Now",
                Rows = { new SyncTimelineTipRow { Key = "Time", Value = nowLocal.ToString("ddd d HH:mm", CultureInfo.CurrentCulture) } }
            };
        }

        static FormattedText Text(string text, Typeface typeface, double size, Brush brush, double dpi)
        {
            // Null text draws as an empty string.
            return new FormattedText(text ?? string.Empty, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, typeface, size, brush, dpi);
        }

        T FindResource<T>(string key) where T : class
        {
            return TryFindResource(key) as T;
        }

        double FindResourceValue(string key, double fallback)
        {
            // Only a boxed double is accepted; a resource of any other type gives the fallback.
            return TryFindResource(key) is double value ? value : fallback;
        }

        Brush FindBrush(string key, Brush fallback)
        {
            return TryFindResource(key) as Brush ?? fallback;
        }

        static Brush WithOpacity(Brush brush, double opacity)
        {
            // The clone is frozen and its opacity multiplied. For example, a brush at 0.8 used at
            // 0.35 ends up at 0.28.
            var clone = brush.Clone();
            clone.Opacity = brush.Opacity * opacity;
            clone.Freeze();
            return clone;
        }
    }
}
