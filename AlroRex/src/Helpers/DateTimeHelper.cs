/*
 * Formats release dates as "M/d/yyyy" in the invariant culture and reads them back from several
 * layouts, and gets the 12-hour clock hour of a DateTime. Parsing falls back to DateTime.MinValue
 * and an optional warning instead of throwing.
 */
using System;
using System.Globalization;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Helpers
{
    public static class DateTimeHelper
    {
        public const string ReleaseDateFormat = "M/d/yyyy";
        private const string LegacyReleaseDateFormat = "yyyy-MM-dd hh:mm:ss";

        public static string FormatReleaseDate(DateTime date)
        {
            return date.ToString(ReleaseDateFormat, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Empty and unparseable input both return DateTime.MinValue, so that value means no usable
        /// date.
        /// </summary>
        public static DateTime ParseReleaseDate(string releaseDate, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(releaseDate))
            {
                logger?.LogWarning("Application.ReleaseDate was empty; defaulting to DateTime.MinValue.");
                return DateTime.MinValue;
            }

            var formats = new[]
            {
                ReleaseDateFormat,
                "MM/dd/yyyy",
                LegacyReleaseDateFormat,
                "M/d/yyyy h:mm:ss tt"
            };

            if (DateTime.TryParseExact(releaseDate, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out var parsed))
            {
                return parsed;
            }

            if (DateTime.TryParse(releaseDate, CultureInfo.CurrentCulture, DateTimeStyles.None, out parsed))
            {
                return parsed;
            }

            logger?.LogWarning($"Unable to parse Application.ReleaseDate value '{releaseDate}'; defaulting to DateTime.MinValue.");
            return DateTime.MinValue;
        }

        /// <summary>
        /// For 19:30 the text is "7:30 PM", the part before ':' is "7", and 7 is returned. For
        /// 00:15 it returns 12. If formatting or parsing throws, the result is 7.
        /// </summary>
        public static int GetHourFromDate(DateTime scheduleTime)
        {
            var time = 7;
            try
            {
                var datte = scheduleTime.ToString("h:m tt", CultureInfo.CreateSpecificCulture("en-US"));
                time = int.Parse(datte.Substring(0, datte.IndexOf(":")));
            }
            catch
            {
            }

            return time;
        }
    }
}
