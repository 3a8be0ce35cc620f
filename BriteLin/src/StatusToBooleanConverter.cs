/*
 * Converts a PatchStatus to a bool for XAML bindings: true only for Available, and false for
 * Published, Superseded and Unavailable.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace BriteLin
{
    /// <summary>
    ///     This convert a <see cref="CvePatch.PatchStatus"/> value into a boolean value.
    /// </summary>
    [ValueConversion(typeof(CvePatch.PatchStatus), typeof(bool))]
    internal class StatusToBooleanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Unboxing throws if the value is null or is not a boxed PatchStatus.
            if ((CvePatch.PatchStatus)value == CvePatch.PatchStatus.Available)
            {
                return (true);
            }
            else
            {
                return (false);
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (value);
        }
    }
}
