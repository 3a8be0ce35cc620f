/*
 * Looks up an enum value's DescriptionAttribute text by reflection and falls back to the value's
 * name when none is found.
 */
using System;
using System.ComponentModel;
using System.Linq;

namespace evlaDex.Shared.Enums {
    public static class EnumExtensions {
        public static string GetDescription(this Enum value) {
            try {
                // An undefined number such as (NotificationIntent)7 gives "7", GetField returns
                // null and the chained call throws; the catch sends that case to the ToString
                // fallback.
                var _description = value.GetType()
                    .GetField(value.ToString())
                    .GetCustomAttributes(typeof(DescriptionAttribute), false)
                    as DescriptionAttribute[];
                if (_description != null && _description.Any()) return _description[0].Description;
            } catch (Exception) {
                // ignored
            }

            return value.ToString();
        }
    }
}
