/*
 * Draws a horizontally scrollable sync timeline on one element, with no child controls.
 * RebuildLayout runs when Chart, Hours or the width changes. It builds a SyncTimelineLayout from
 * those three inputs, caches it, derives ScrollableWidth and CanScroll, and re-clamps
 * HorizontalOffset. OnRender draws the cached layout in content coordinates, shifted once by the
 * offset, and records a hit rectangle for each drawn "Now" tag and each marker that carries a tip.
 * Mouse moves convert the pointer back into content space, look up the topmost recorded rectangle
 * and show its tip in a popup. Because the hit list is refilled on each render, it always reflects
 * the last drawn frame.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using CalteVan.ViewModel;

namespace CalteVan.View
{
    /// <summary>
    /// Draws the synchronization timeline: time axis, "Now" line, marker layers and hover tooltips.
    /// A framework element rather than a composite of controls — positions come from a layout
    /// model and everything is drawn in OnRender.
    /// </summary>
    public sealed class TimelineChartView : FrameworkElement
    {
        /// <summary>
        /// A new chart changes the row count, so it remeasures (the height comes from the rows) and
        /// rebuilds the layout through the callback.
        /// </summary>
        public static readonly DependencyProperty ChartProperty = DependencyProperty.Register(
            nameof(Chart), typeof(SyncTimelineChart), typeof(TimelineChartView),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsMeasure, OnLayoutInputChanged));

        /// <summary>
        /// Length of the axis in hours, passed to SyncTimelineLayout.Build. The default 168 is
        /// seven days. Changing it rebuilds the layout and resets the scroll position.
        /// </summary>
        public static readonly DependencyProperty HoursProperty = DependencyProperty.Register(
            nameof(Hours), typeof(int), typeof(TimelineChartView),
            new FrameworkPropertyMetadata(168, OnHoursChanged));

        /// <summary>
        /// Scroll position in DIPs into the content axis. It binds two-way by default, so a bound
        /// scrollbar and the view stay in step. Coercion keeps it within 0..ScrollableWidth, and a
        /// change hides any open tip.
        /// </summary>
        public static readonly DependencyProperty HorizontalOffsetProperty = DependencyProperty.Register(
            nameof(HorizontalOffset), typeof(double), typeof(TimelineChartView),
            new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.AffectsRender | FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                OnOffsetChanged, CoerceOffset));

        /// <summary>
        /// The template is copied straight onto the popup's presenter, since the presenter is not
        /// in a template that could bind to it.
        /// </summary>
        public static readonly DependencyProperty TipTemplateProperty = DependencyProperty.Register(
            nameof(TipTemplate), typeof(DataTemplate), typeof(TimelineChartView),
            new PropertyMetadata(null, (d, e) => ((TimelineChartView)d)._presenter.ContentTemplate = (DataTemplate)e.NewValue));

        /// <summary>
        /// Read-only properties: only RebuildLayout sets them, through the private keys.
        /// </summary>
        private static readonly DependencyPropertyKey ScrollableWidthKey =
            DependencyProperty.RegisterReadOnly(nameof(ScrollableWidth), typeof(double), typeof(TimelineChartView),
                new PropertyMetadata(0d));
        public static readonly DependencyProperty ScrollableWidthProperty = ScrollableWidthKey.DependencyProperty;

        private static readonly DependencyPropertyKey CanScrollKey =
            DependencyProperty.RegisterReadOnly(nameof(CanScroll), typeof(bool), typeof(TimelineChartView),
                new PropertyMetadata(false));
        public static readonly DependencyProperty CanScrollProperty = CanScrollKey.DependencyProperty;

        // Row geometry.
        public const double HeaderHeight = 24;
        /// <summary>
        /// Extra height inserted above a lane whose row starts a group.
        /// </summary>
        public const double GroupHeight = 22;
        /// <summary>
        /// Height of one lane; the divider line is drawn at its bottom edge.
        /// </summary>
        public const double LaneHeight = 36;
        private const double BarHeight = 10;
        /// <summary>
        /// Also the distance from a lane's top to its marker centerline, and the top of the "Now"
        /// line.
        /// </summary>
        private const double PillHeight = 18;
        /// <summary>
        /// Margin around the tip content. Offset math adds or subtracts it so the visible content,
        /// not the margin box, lines up with the pointer and the control edges.
        /// </summary>
        private const double TipMargin = 16;
        /// <summary>
        /// Gap between the tip and the pointer or target.
        /// </summary>
        private const double TipGap = 10;

        /// <summary>
        /// Never hit-testable, so the popup does not take mouse input from the chart beneath it.
        /// </summary>
        private readonly Popup _popup;
        private readonly ContentPresenter _presenter;
        /// <summary>
        /// Hit zones in content coordinates, in draw order, so a later entry lies on top of an
        /// earlier one. Cleared and refilled by OnRender.
        /// </summary>
        private readonly List<KeyValuePair<Rect, SyncTimelineTip>> _hits = new List<KeyValuePair<Rect, SyncTimelineTip>>();
        /// <summary>
        /// Null when there is no chart or no width. OnRender then draws only the transparent
        /// background.
        /// </summary>
        private SyncTimelineLayout _layout;
        /// <summary>
        /// The tip currently in the popup. ShowTip compares against it by reference to skip
        /// re-measuring.
        /// </summary>
        private SyncTimelineTip _shownTip;
        private double _layoutWidth = -1;

        public TimelineChartView()
        {
            // Clipping keeps content drawn outside the visible window, with the translate applied,
            // from painting over neighbouring elements.
            ClipToBounds = true;
            Focusable = false;
            _presenter = new ContentPresenter { Margin = new Thickness(TipMargin) };
            _popup = new Popup
            {
                AllowsTransparency = true,
                Placement = PlacementMode.Relative,
                PlacementTarget = this,
                IsHitTestVisible = false,
                Child = _presenter,
            };
            // Making the popup a logical child, together with the LogicalChildren override, lets
            // it and its template resolve resources and inherited values through this control.
            AddLogicalChild(_popup);
        }

        public SyncTimelineChart Chart
        {
            get { return (SyncTimelineChart)GetValue(ChartProperty); }
            set { SetValue(ChartProperty, value); }
        }

        public int Hours
        {
            get { return (int)GetValue(HoursProperty); }
            set { SetValue(HoursProperty, value); }
        }

        public double HorizontalOffset
        {
            get { return (double)GetValue(HorizontalOffsetProperty); }
            set { SetValue(HorizontalOffsetProperty, value); }
        }

        public DataTemplate TipTemplate
        {
            get { return (DataTemplate)GetValue(TipTemplateProperty); }
            set { SetValue(TipTemplateProperty, value); }
        }

        public double ScrollableWidth
        {
            get { return (double)GetValue(ScrollableWidthProperty); }
        }

        public bool CanScroll
        {
            get { return (bool)GetValue(CanScrollProperty); }
        }

        /// <summary>The last computed layout.</summary>
        internal SyncTimelineLayout CurrentLayout
        {
            get { return _layout; }
        }

        protected override System.Collections.IEnumerator LogicalChildren
        {
            get { return new object[] { _popup }.GetEnumerator(); }
        }

        /// <summary>
        /// Sums the fixed row heights; it does not depend on the layout. Example: three rows where
        /// the first and third start a group give 24 + (22+36) + 36 + (22+36) = 176. A null chart
        /// gives just the header, 24.
        /// </summary>
        public static double GetContentHeight(SyncTimelineChart chart)
        {
            double height = HeaderHeight;
            if (chart != null)
            {
                foreach (SyncTimelineRow row in chart.Rows)
                    height += (row.IsGroupStart ? GroupHeight : 0) + LaneHeight;
            }
            return height;
        }

        /// <summary>Height is fixed by the rows; width is whatever the panel offers. Never measures to content width.</summary>
        protected override Size MeasureOverride(Size availableSize)
        {
            // Reporting width 0 leaves the width to the parent's arrange pass, so the axis scrolls
            // instead of growing the control.
            return new Size(0, GetContentHeight(Chart));
        }

        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);
            // Only the width feeds the layout, so height-only changes do not rebuild.
            if (sizeInfo.WidthChanged)
                RebuildLayout();
        }

        // -------------------------------------------------------------------------------------------
        // Hit testing and tooltips

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            Point pointer = e.GetPosition(this);
            // Adds the scroll offset to map the viewport point onto the unscrolled axis that the
            // hit zones use.
            Point content = new Point(pointer.X + HorizontalOffset, pointer.Y);
            KeyValuePair<Rect, SyncTimelineTip>? hit = ResolveHit(content);
            if (hit != null)
                ShowTip(hit.Value.Value, hit.Value.Key, pointer);
            else
                HideTip();
        }

        /// <summary>Returns the topmost hit zone containing the point, in content coordinates.</summary>
        internal KeyValuePair<Rect, SyncTimelineTip>? ResolveHit(Point contentPoint)
        {
            // Walks backwards so the most recently added zone wins where rectangles overlap.
            for (int i = _hits.Count - 1; i >= 0; i--)
            {
                if (_hits[i].Key.Contains(contentPoint))
                    return _hits[i];
            }
            return null;
        }

        /// <summary>
        /// Lets a caller drive OnRender with its own DrawingContext; this also refills the hit
        /// zones.
        /// </summary>
        internal void RenderForTest(DrawingContext dc) { OnRender(dc); }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            HideTip();
        }

        // -------------------------------------------------------------------------------------------
        // Rendering
        //
        // Everything is drawn in content coordinates, i.e. the unscrolled axis. A single translate
        // applies the scroll for the whole render; hit tests convert the pointer back into content
        // space once, on the way in.

        protected override void OnRender(DrawingContext dc)
        {
            // Cleared before any early return, so zones from an earlier layout do not remain
            // hit-testable.
            _hits.Clear();
            double width = ActualWidth;
            double height = ActualHeight;
            // Transparent background so the whole surface receives mouse input.
            dc.DrawRectangle(Brushes.Transparent, null, new Rect(0, 0, width, height));

            SyncTimelineLayout layout = _layout;
            // No layout, no lanes or zero width: only the transparent background is drawn.
            if (layout == null || layout.Lanes.Count == 0 || width <= 0)
                return;
            double offset = HorizontalOffset;

            // FormattedText needs the pixels-per-DIP value to place glyphs correctly on this
            // monitor.
            double dpi = VisualTreeHelper.GetDpi(this).PixelsPerDip;
            Typeface typeface = new Typeface(FindResource<FontFamily>("Poppins") ?? SystemFonts.MessageFontFamily,
                FontStyles.Normal, FontWeights.Normal, FontStretches.Normal);
            Typeface bold = new Typeface(typeface.FontFamily, FontStyles.Normal, FontWeights.SemiBold, FontStretches.Normal);
            // The resource must be a double; anything else falls back to 11.
            double smallSize = FindResourceValue("FontSizeCompact", 11);
            Brush border = FindBrush("BorderBrush", Brushes.Gray);
            Brush primaryText = FindBrush("PrimaryTextBrush", Brushes.White);
            Brush secondaryText = FindBrush("SecondaryTextBrush", Brushes.LightGray);
            Brush panelBrush = FindBrush("PanelBackgroundBrush", Brushes.Black);
            Brush accent = FindBrush("AccentBrush", Brushes.SeaGreen);
            Brush onAccent = FindBrush("AccentForegroundBrush", Brushes.White);
            Brush warning = FindBrush("WarningBrush", Brushes.Gold);
            Brush success = FindBrush("SuccessBrush", Brushes.Green);
            Brush error = FindBrush("ErrorBrush", Brushes.Red);
            // No fallback: without this resource, running bars get no stripe overlay.
            Brush stripe = FindBrush("RunningStripeBrush", null);

            // Every drawing call after this uses content coordinates. The matching Pop is at the
            // end, and all early returns come before this push.
            dc.PushTransform(new TranslateTransform(-offset, 0));
            // Visible range in content coordinates.
            double left = offset;
            double right = offset + width;

            // "Now" background fill to its left
            if (layout.NowX > left)
            {
                // Cloned before the opacity change, because a theme brush may be frozen or shared.
                // The shade runs from the left edge of the view to NowX or to the right edge,
                // whichever is smaller.
                Brush fill = secondaryText.Clone();
                fill.Opacity = 0.06;
                dc.DrawRectangle(fill, null, new Rect(left, 0, Math.Min(layout.NowX, right) - left, height));
            }

            // A 20 DIP slack keeps the tag drawn while it is partly visible at either edge.
            bool nowVisible = layout.NowX >= left - 20 && layout.NowX <= right + 20;
            FormattedText nowText = nowVisible ? Text("Now", bold, 10, onAccent, dpi) : null;
            // The tag is the text width plus 4 DIP padding on each side, centered on NowX, 3 DIP
            // from the top.
            Rect nowTag = nowVisible
                ? new Rect(layout.NowX - nowText.Width / 2 - 4, 3, nowText.Width + 8, nowText.Height)
                : Rect.Empty;
            if (nowVisible)
            {
                Rect nowTarget = nowTag;
                // Enlarges the hover target 3 DIP to each side and 4 DIP above and below, so the
                // small tag is easier to hit.
                nowTarget.Inflate(3, 4);
                _hits.Add(new KeyValuePair<Rect, SyncTimelineTip>(nowTarget, NowTip(layout.NowLocal)));
            }

            // Time axis and ticks
            Pen tickPen = new Pen(border, 1) { Brush = WithOpacity(border, 0.35) };
            // Midnight ticks use the full border color; other ticks use it at 35% opacity.
            Pen midnightPen = new Pen(border, 1);
            foreach (SyncTimelineTick tick in layout.Ticks)
            {
                // Ticks up to 120 DIP left of the view are kept because their label starts at
                // tick.X + 4 and may still be visible.
                if (tick.X < left - 120 || tick.X > right)
                    continue;
                // Rounding and adding 0.5 centers a 1 px line on a pixel so it draws sharp.
                // Example: 100.3 becomes 100.5.
                double x = Math.Round(tick.X) + 0.5;
                dc.DrawLine(tick.IsMidnight ? midnightPen : tickPen, new Point(x, HeaderHeight), new Point(x, height));
                FormattedText label = Text(tick.Label, tick.IsMidnight ? bold : typeface, smallSize,
                    tick.IsMidnight ? primaryText : secondaryText, dpi);
                Rect labelRect = new Rect(tick.X + 4, (HeaderHeight - label.Height) / 2, label.Width, label.Height);
                // Tick labels that would collide with the "Now" tag are dropped; the tag wins.
                if (nowTag.IsEmpty || !labelRect.IntersectsWith(nowTag))
                    dc.DrawText(label, labelRect.TopLeft);
            }
            Pen divider = new Pen(border, 1);
            dc.DrawLine(divider, new Point(left, HeaderHeight - 0.5), new Point(right, HeaderHeight - 0.5));

            // Rows, lanes, markers
            Pen laneDivider = new Pen(WithOpacity(border, 0.5), 1);
            // Tracks the top of the current lane as lanes stack below the header.
            double rowTop = HeaderHeight;
            foreach (SyncTimelineLane lane in layout.Lanes)
            {
                if (lane.Row.IsGroupStart)
                    rowTop += GroupHeight;
                // Example: a first lane that starts a group has rowTop 24 + 22 = 46, so its
                // markers center at 64, and the lane ends at 46 + 36 = 82.
                double mid = rowTop + PillHeight;
                foreach (SyncTimelineMarker marker in lane.Markers)
                {
                    if (marker.X + marker.Width < left - 20 || marker.X > right + 20)
                        continue;
                    // 4 is reserved for waiting; 0–3 are the series palette.
                    int paletteIndex = marker.ColorIndex == 4 ? 4 : (Math.Abs(marker.ColorIndex) % 4);
                    // Index 4 keeps its own slot; others wrap into 0–3. Example: ColorIndex -6
                    // gives |-6| % 4 = 2, so TimelineBar2Brush. A missing resource falls back to
                    // the accent brush.
                    Brush series = FindBrush("TimelineBar" + paletteIndex + "Brush", accent);
                    Rect drawn = DrawMarker(dc, marker, mid, series, panelBrush, warning, success, error, stripe, bold, dpi);
                    // Only markers with a tip become hover targets, padded like the "Now" tag.
                    if (marker.Tip != null)
                    {
                        drawn.Inflate(3, 4);
                        _hits.Add(new KeyValuePair<Rect, SyncTimelineTip>(drawn, marker.Tip));
                    }
                }
                // The text is pinned to the right edge of the visible window, not to a content
                // position. The panel-colored box behind it hides markers underneath.
                if (!string.IsNullOrEmpty(lane.NextText))
                {
                    FormattedText next = Text(lane.NextText, typeface, smallSize, secondaryText, dpi);
                    double nextX = left + width - next.Width - 8;
                    dc.DrawRectangle(panelBrush, null, new Rect(nextX - 6, mid - next.Height / 2, next.Width + 14, next.Height));
                    dc.DrawText(next, new Point(nextX, mid - next.Height / 2));
                }
                rowTop += LaneHeight;
                // The divider sits half a pixel above the lane's bottom so the 1 px line stays
                // crisp.
                dc.DrawLine(laneDivider, new Point(left, rowTop - 0.5), new Point(right, rowTop - 0.5));
            }

            // "Now" line and tag draw last, over the lanes.
            if (nowVisible)
            {
                // A 2 DIP line centered on NowX, from the tag row down to the bottom. It is drawn
                // after the lanes so it stays on top.
                Rect nowLine = new Rect(layout.NowX - 1, PillHeight, 2, height - PillHeight);
                dc.DrawRectangle(accent, null, nowLine);
                dc.DrawRoundedRectangle(accent, null, nowTag, 3, 3);
                dc.DrawText(nowText, new Point(nowTag.X + 4, nowTag.Y));
            }

            // Undoes the scroll translate pushed at the start of the render.
            dc.Pop();
        }

        /// <summary>One drawing per marker kind. Past markers never use the current-series fill.</summary>
        private static Rect DrawMarker(DrawingContext dc, SyncTimelineMarker marker, double mid, Brush series,
            Brush panel, Brush warning, Brush success, Brush error, Brush stripe, Typeface bold, double dpi)
        {
            // Diameter of the dot and ring markers; also the size of their hit rectangle.
            double markerSize = 12;
            double markerCenterX = marker.X + marker.Width / 2;
            // The warning outline is used only for conflicting markers; otherwise bars and dots
            // get no warning stroke.
            Pen outline = marker.HasConflict ? new Pen(warning, 2) : null;
            switch (marker.Kind)
            {
                case SyncTimelineMarkerKind.Past:
                case SyncTimelineMarkerKind.Running:
                {
                    // A 10 DIP bar centered on mid, at least 1 DIP wide so zero-length runs still
                    // show.
                    Rect bar = new Rect(marker.X, mid - 5, Math.Max(1, marker.Width), BarHeight);
                    bool running = marker.Kind == SyncTimelineMarkerKind.Running;
                    // Past runs use the series color at 70% opacity; running ones use full opacity
                    // plus the optional stripe overlay.
                    dc.DrawRoundedRectangle(running ? series : WithOpacity(series, 0.7), outline, bar, 3, 3);
                    if (running && stripe != null)
                        dc.DrawRoundedRectangle(stripe, null, bar, 3, 3);
                    if (!running)
                    {
                        // A 3 DIP status tick, 16 DIP tall, flush with the bar's right end:
                        // success or error color.
                        dc.DrawRectangle(marker.Succeeded ? success : error, null,
                            new Rect(bar.Right - 3, mid - 8, 3, 16));
                    }
                    // The returned rectangle is 16 DIP tall so it covers the status tick, not just
                    // the bar.
                    return new Rect(bar.X, mid - 8, bar.Width, 16);
                }
                case SyncTimelineMarkerKind.Cluster:
                {
                    FormattedText count = Text(marker.CountText, bold, 10, Brushes.White, dpi);
                    // The pill is at least as wide as it is tall. Example: count text 20 DIP wide
                    // gives 30; 5 DIP gives 18, a circle.
                    double width = Math.Max(PillHeight, count.Width + 10);
                    Rect cluster = new Rect(markerCenterX - width / 2, mid - PillHeight / 2, width, PillHeight);
                    // Always an outline around the count badge: the warning pen on conflict, otherwise a panel-colored stroke.
                    dc.DrawRoundedRectangle(series, outline ?? new Pen(panel, 2), cluster, PillHeight / 2, PillHeight / 2);
                    dc.DrawText(count, new Point(markerCenterX - count.Width / 2, mid - count.Height / 2));
                    return cluster;
                }
                case SyncTimelineMarkerKind.Waiting:
                case SyncTimelineMarkerKind.Skipped:
                case SyncTimelineMarkerKind.Queued:
                {
                    // Rings take the warning color on conflict and the series color otherwise; the
                    // fill is always the panel color.
                    Pen ring = new Pen(marker.HasConflict ? warning : series, 2);
                    if (marker.Kind == SyncTimelineMarkerKind.Queued)
                        ring.DashStyle = new DashStyle((IEnumerable<double>)new[] { 1.5, 1.0 }, 0);
                    if (marker.Kind == SyncTimelineMarkerKind.Skipped)
                        dc.PushOpacity(0.40);
                    // A radius of 5 instead of 6 keeps the 2 DIP stroke inside the 12 DIP box.
                    dc.DrawEllipse(panel, ring, new Point(markerCenterX, mid), markerSize / 2 - 1, markerSize / 2 - 1);
                    if (marker.Kind == SyncTimelineMarkerKind.Skipped)
                        dc.Pop();
                    return new Rect(markerCenterX - markerSize / 2, mid - markerSize / 2, markerSize, markerSize);
                }
                default:
                {
                    // Any other kind is drawn as a solid dot of radius 6 in the series color.
                    dc.DrawEllipse(series, outline ?? new Pen(panel, 2), new Point(markerCenterX, mid),
                        markerSize / 2, markerSize / 2);
                    return new Rect(markerCenterX - markerSize / 2, mid - markerSize / 2, markerSize, markerSize);
                }
            }
        }

        // -------------------------------------------------------------------------------------------
        // Tooltip geometry

        private void ShowTip(SyncTimelineTip tip, Rect target, Point pointer)
        {
            // Hovering the same open tip only repositions it. A new tip replaces the content and
            // is re-measured once.
            bool sameTip = ReferenceEquals(tip, _shownTip) && _popup.IsOpen;
            if (!sameTip)
            {
                _shownTip = tip;
                _presenter.Content = tip;   // formatting is the view's job, never the model's
                // Measuring at infinite size yields the template's natural size, margin included,
                // for DesiredSize.
                _presenter.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            }
            Size tipSize = _presenter.DesiredSize;

            Point computed = ComputeTipOffset(target, tipSize, pointer, ActualWidth, HorizontalOffset);
            double offsetX = computed.X;
            double offsetY = computed.Y;

            // If the tip would end up above the top of the screen, place it below the target instead.
            if (PointToScreenSafe(offsetY + TipMargin) < 0)
                offsetY = target.Bottom + TipGap - TipMargin;

            _popup.HorizontalOffset = offsetX;
            _popup.VerticalOffset = offsetY;
            // Setting the offsets before opening places the tip directly at its final position.
            _popup.IsOpen = true;
        }

        /// <summary>
        /// Centers the tip over its target and clamps it within the control's width, then places it
        /// above the pointer. The target is in content coordinates and is converted by subtracting
        /// the horizontal offset.
        /// </summary>
        internal static Point ComputeTipOffset(Rect target, Size tip, Point pointer, double actualWidth, double horizontalOffset)
        {
            // Example: target X 300, width 20, offset 100, tip width 132 (100 + 2×16) gives 300 −
            // 100 + 10 − 66 = 144. With actualWidth 250 the upper clamp is 250 − 132 + 16 = 134,
            // so X is 134.
            double offsetX = target.X - horizontalOffset + target.Width / 2 - tip.Width / 2;
            offsetX = Math.Max(-TipMargin, Math.Min(actualWidth - tip.Width + TipMargin, offsetX));
            // Example: pointer Y 60 and tip height 62 give 60 − 62 − 10 + 16 = 4. The visible
            // content ends 10 DIP above the pointer.
            double offsetY = pointer.Y - tip.Height - TipGap + TipMargin;
            return new Point(offsetX, offsetY);
        }

        private double PointToScreenSafe(double y)
        {
            // Converting to screen coordinates may throw if the element is not hosted
            //   — treat it as "no containing screen" rather than crashing.
            try
            {
                // When the element is not hosted, 0 is returned. That is not below zero, so the
                // tip stays above the pointer.
                return PresentationSource.FromVisual(this) == null ? 0 : PointToScreen(new Point(0, y)).Y;
            }
            catch (InvalidOperationException)
            {
                return 0;
            }
        }

        private void HideTip()
        {
            // Clearing the cached tip forces a re-measure the next time any tip is shown.
            _shownTip = null;
            _popup.IsOpen = false;
        }

        // -------------------------------------------------------------------------------------------
        // Layout

        private void RebuildLayout()
        {
            // The hit zones and geometry are about to change, so an open tip would point at stale
            // content.
            HideTip();
            double width = ActualWidth;
            _layoutWidth = width;
            _layout = Chart != null && width > 0
                ? SyncTimelineLayout.Build(Chart, Hours, width, null) : null;
            // How far the axis extends past the control's own width, in whole DIPs.
            double scrollable = _layout == null ? 0 : Math.Max(0, Math.Floor(_layout.Width - width));
            SetValue(ScrollableWidthKey, scrollable);
            SetValue(CanScrollKey, scrollable > 0);
            // Re-clamps the current offset against the new ScrollableWidth.
            CoerceValue(HorizontalOffsetProperty);
            InvalidateVisual();
        }

        private static void OnLayoutInputChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((TimelineChartView)d).RebuildLayout();
        }

        private static void OnHoursChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            TimelineChartView view = (TimelineChartView)d;
            view.RebuildLayout();
            // Set after RebuildLayout so coercion already sees the new range.
            view.HorizontalOffset = 0;   // a new range starts scrolled to its origin
        }

        private static void OnOffsetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // If the content scrolls underneath an open tooltip, the tooltip no longer points at its target.
            ((TimelineChartView)d).HideTip();
        }

        private static object CoerceOffset(DependencyObject d, object value)
        {
            double scrollable = ((TimelineChartView)d).ScrollableWidth;
            double offset = (double)value;
            // NaN becomes 0; other values are clamped. Example: with 700 scrollable, 900 becomes
            // 700 and -5 becomes 0.
            return double.IsNaN(offset) ? 0 : Math.Max(0, Math.Min(scrollable, offset));
        }

        // -------------------------------------------------------------------------------------------
        // Helpers

        private static SyncTimelineTip NowTip(DateTime nowLocal)
        {
            return new SyncTimelineTip
            {
                Title = "Now",
                Rows = { new SyncTimelineTipRow { Key = "Time", Value = nowLocal.ToString("ddd d HH:mm", CultureInfo.CurrentCulture) } }
            };
        }

        private static FormattedText Text(string text, Typeface typeface, double size, Brush brush, double dpi)
        {
            // A null label draws as an empty string instead of failing.
            return new FormattedText(text ?? string.Empty, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight,
                typeface, size, brush, dpi);
        }

        private T FindResource<T>(string key) where T : class
        {
            return TryFindResource(key) as T;
        }

        private double FindResourceValue(string key, double fallback)
        {
            object value = TryFindResource(key);
            return value is double number ? number : fallback;
        }

        private Brush FindBrush(string key, Brush fallback)
        {
            return TryFindResource(key) as Brush ?? fallback;
        }

        private static Brush WithOpacity(Brush brush, double opacity)
        {
            // The clone multiplies the existing opacity instead of replacing it, and is frozen so
            // it can be shared cheaply.
            Brush clone = brush.Clone();
            clone.Opacity = brush.Opacity * opacity;
            clone.Freeze();
            return clone;
        }
    }
}
