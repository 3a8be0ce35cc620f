/*
 * Converts enum values to display text taken from each member's Description attribute, or from the
 * field name when none is set, and defines an attribute that tags fields with a task category. The
 * converter builds its value-to-text table once during construction, and string conversion
 * afterwards only reads that table.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.ComponentModel;

namespace PelbeFen
{
    public class EnumDescriptionConverter<T> : EnumConverter
        where T : struct, IConvertible
    {
        Dictionary<T, string> enumDescriptions = new Dictionary<T, string>();

        public EnumDescriptionConverter()
            : base(typeof(T))
        {
            // The struct and IConvertible constraints still admit types such as int, so this check
            // rejects them before reflection reads their members.
            if (!typeof(T).IsEnum)
            {
                throw new ArgumentException(typeof(T).Name + " is not an Enum");
            }
            LoadEnumDescriptions();
        }
        private void LoadEnumDescriptions()
        {
            foreach (FieldInfo currentField in typeof(T).GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                String description;
                DescriptionAttribute customAttribute = currentField.GetCustomAttribute<DescriptionAttribute>();
                if (customAttribute == null)
                    description = currentField.Name;
                else
                    description = customAttribute.Description;                
                // Add throws if two members share one value, so an enum with aliased members makes
                // construction fail.
                enumDescriptions.Add((T)currentField.GetValue(null), description);
            }
        }
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value != null)
            {
                var enumValue = (T)value;
                if (enumDescriptions.ContainsKey(enumValue))
                    return enumDescriptions[enumValue];
                // Values without a declared member, such as combined flags, fall back to the
                // enum's own formatting.
                return enumValue.ToString(null);
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
    [AttributeUsage(AttributeTargets.Field)]
    public class NotificationTagAttribute : Attribute
    {
        public NotificationTagAttribute(Enums.TaskCategory taskCategory)
        {
            this.Category = taskCategory;
        }
        
        public Enums.TaskCategory Category { get; }
    }
}
