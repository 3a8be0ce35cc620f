/*
 * Value converter that picks one of four palette brushes from an integer index. Index 4 maps to
 * OtherBrush, or to Brush0 when OtherBrush is null. Other integers wrap through their absolute
 * value modulo 4, so -1 gives Brush1 and 6 gives Brush2. Non-integer input gives Brush0.
 * ConvertBack returns Binding.DoNothing, so two-way bindings never write back.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace CalteVan.View
{
    /// <summary>Maps marker color index 0–3 to the stable palette; index 4 (waiting) shares series 0's color unless overridden.</summary>
    public sealed class TimelineColorConverter : IValueConverter
    {
        public Brush Brush0 { get; set; }
        public Brush Brush1 { get; set; }
        public Brush Brush2 { get; set; }
        public Brush Brush3 { get; set; }
        /// <summary>Optional override for index 4 (waiting).</summary>
        public Brush OtherBrush { get; set; }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is int i && i == 4)
                return OtherBrush ?? Brush0;
            int idx = value is int n ? Math.Abs(n) % 4 : 0;
            switch (idx)
            {
                case 1:  return Brush1;
                case 2:  return Brush2;
                case 3:  return Brush3;
                default: return Brush0;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => Binding.DoNothing;
    }
}
