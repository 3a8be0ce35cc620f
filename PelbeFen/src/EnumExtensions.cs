using System;
using System.ComponentModel;
using System.Linq;

namespace PelbeFen
{
    /// <summary>
    /// Attribute lookups on enum members, such as TaskKind's NotificationTag or a Description.
    /// </summary>
    public static class EnumExtensions
    {
        /// <summary>
        /// The first attribute of type T on the value's member, or null when the member has none
        /// or the value names no single member.
        /// </summary>
        public static T GetAttribute<T>(this Enum value) where T : Attribute
        {
            return value.GetType().GetField(value.ToString())?.GetCustomAttributes(typeof(T), false).OfType<T>().FirstOrDefault();
        }

        /// <summary>
        /// The member's Description, else its name. Generic, so that it is chosen over the
        /// non-generic GetDescription(Enum) of other imported namespaces instead of clashing.
        /// </summary>
        public static string GetDescription<T>(this T value) where T : Enum
        {
            return value.GetAttribute<DescriptionAttribute>()?.Description ?? value.ToString();
        }
    }
}
