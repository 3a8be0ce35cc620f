using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.IO;

namespace TelleNo.Helpers
{
    /// <summary>
    /// Helper class for CSV export operations
    /// </summary>
    public static class CsvHelper
    {
        /// <summary>
        /// Export a collection to CSV file with custom attribute support
        /// </summary>
        /// <typeparam name="T">Type of the collection items</typeparam>
        /// <param name="collection">Collection to export</param>
        /// <param name="filePath">Output CSV file path</param>
        public static void ExportToCsv<T>(IList<T> collection, string filePath)
        {
            // DeclaredOnly drops inherited properties, so base-class columns never appear in the
            // file; static and non-public properties are skipped too.
            var properties = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly);
            var filteredProperties = FilterAndOrderPropertiesForCsvExport(properties);
            var csv = new StringBuilder();

            // Write headers
            var headers = filteredProperties.Select(p => GetHeaderName(p));
            // Headers are joined raw, unlike data values, so a header name holding a comma or
            // quote will shift the columns.
            csv.AppendLine(string.Join(",", headers));

            // Write data rows
            foreach (var item in collection)
            {
                var values = filteredProperties.Select(p =>
                {
                    var value = p.GetValue(item, null);
                    // Null becomes an empty unquoted field, so it stays distinct from an empty
                    // string, which is written as "".
                    if (value == null)
                        return "";
                    else
                    {
                        // Escape quotes and always wrap the value in quotes
                        var stringValue = value.ToString().Replace("\"", "\"\"");
                        // Every non-null value is quoted, so commas and line breaks inside it stay
                        // in one field; a value of He said "hi" becomes "He said ""hi""".
                        return $"\"{stringValue}\"";
                    }
                });
                csv.AppendLine(string.Join(",", values));
            }

            // The whole file is built in memory and then written in one go, replacing any existing
            // file at that path.
            File.WriteAllText(filePath, csv.ToString(), Encoding.UTF8);
        }

        /// <summary>
        /// Get the header name for a property, checking for CsvHelperAttribute first
        /// </summary>
        private static string GetHeaderName(PropertyInfo property)
        {
            // GetCustomAttribute throws AmbiguousMatchException if more than one
            // CsvHelperAttribute is present; AttributeUsage here leaves AllowMultiple false, so
            // only one is allowed.
            var csvHelperAttr = property.GetCustomAttribute<CsvHelperAttribute>();
            
            // An empty HeaderName counts as unset and falls back to the property name.
            if (csvHelperAttr != null && !string.IsNullOrEmpty(csvHelperAttr.HeaderName))
                return csvHelperAttr.HeaderName;
            
            return property.Name;
        }

        /// <summary>
        /// Filter and order properties based on Csv attributes
        /// </summary>
        private static PropertyInfo[] FilterAndOrderPropertiesForCsvExport(PropertyInfo[] allProperties)
        {
            var filteredProperties = new List<PropertyInfo>();

            foreach (var property in allProperties)
            {
                if (!ShouldExcludeProperty(property))
                {
                    filteredProperties.Add(property);
                }
            }

            // Order by CsvHelperAttribute.Order (default: int.MaxValue means unordered, placed last)
            return filteredProperties
                .OrderBy(p =>
                {
                    // A CsvHelperAttribute with no Order set also sorts as int.MaxValue, so it
                    // shares the last group with unattributed properties.
                    var csvHelperAttr = p.GetCustomAttribute<CsvHelperAttribute>();
                    
                    // If no CsvHelperAttribute, place after explicitly ordered items
                    if (csvHelperAttr == null) return int.MaxValue;
                    
                    // OrderBy is a stable sort and ThenBy breaks ties by name, so columns with
                    // equal Order come out alphabetically, whatever order reflection returned them
                    // in.
                    return csvHelperAttr.Order;
                })
                .ThenBy(p => p.Name) // Secondary sort by property name for consistency
                .ToArray();
        }

        /// <summary>
        /// Determine if a property should be excluded from CSV export
        /// </summary>
        private static bool ShouldExcludeProperty(PropertyInfo property)
        {
            // Any exception while reading attributes, for example from a type in an attribute that
            // fails to load, leaves the property included.
            try
            {
                // Check for CsvIgnoreAttribute
                var csvIgnoreAttr = property.GetCustomAttribute<CsvIgnoreAttribute>();
                if (csvIgnoreAttr != null)
                    return true;

                // Check for CsvHelperAttribute.Exclude
                var csvHelperAttr = property.GetCustomAttribute<CsvHelperAttribute>();
                if (csvHelperAttr != null && csvHelperAttr.Exclude)
                    return true;

                // Check for other common exclusion attributes
                var attributes = property.GetCustomAttributes(false);
                foreach (var attr in attributes)
                {
                    // The match is on the simple type name, so any JsonIgnoreAttribute,
                    // XmlIgnoreAttribute or IgnoreDataMemberAttribute hides the property, whatever
                    // its namespace or library, with no reference to that library needed.
                    var attrType = attr.GetType();
                    
                    // Check for attributes with names that suggest exclusion from serialization
                    if (attrType.Name == "JsonIgnoreAttribute" || 
                        attrType.Name == "XmlIgnoreAttribute" ||
                        attrType.Name == "IgnoreDataMemberAttribute")
                    {
                        return true;
                    }
                }

                return false;
            }
            catch
            {
                // If attribute checking fails, include the property by default
                return false;
            }
        }

    }

    /// <summary>
    /// Attribute to mark properties that should be excluded from CSV export
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class CsvIgnoreAttribute : Attribute
    {
        public CsvIgnoreAttribute()
        {
        }
    }

    /// <summary>
    /// Attribute to control CSV export and import behavior for properties
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class CsvHelperAttribute : Attribute
    {
        /// <summary>
        /// Explicitly exclude this property from CSV export
        /// </summary>
        public bool Exclude { get; set; } = false;

        /// <summary>
        /// Custom column name for CSV export
        /// </summary>
        public string HeaderName { get; set; }

        /// <summary>
        /// Specify the desired order of columns in CSV export (lower numbers come first)
        /// </summary>
        public int Order { get; set; } = int.MaxValue;

        /// <summary>
        /// Indicates this property should be serialized as a JSON string when exporting
        /// or deserialized from a JSON string when importing.
        /// </summary>
        public bool ConvertToJson { get; set; } = false;

        /// <summary>
        /// Name of a boolean property on the same object. When the configured
        /// property is null the named bool property will be set to true (used to
        /// mark fields like "x64ScriptIsNull" when x64Script is null).
        /// </summary>
        public string NullBoolFieldDependency { get; set; }

        /// <summary>
        /// Name of a string property on the same object. When the configured
        /// property is empty/null the named string property will be set to the
        /// configured full file name (insert during import/deserialization).
        /// </summary>
        public string NullStringFieldDependency { get; set; }

        public CsvHelperAttribute()
        {
        }
    }
}
