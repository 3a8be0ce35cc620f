/*
 * Writes a list of objects to a CSV file by reflecting over T's public instance properties: a
 * header row of property names, then one row per item.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

namespace AlroRex.Helpers
{
    public static class CsvHelper
    {
        public static void ExportToCsv<T>(IList<T> collection, string filePath)
        {
            // This reads the declared T, not each item's runtime type, so extra properties on
            // derived items are not exported.
            var properties = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance);
            var csv = new StringBuilder();

            // Write header
            csv.AppendLine(string.Join(",", properties.Select(p => p.Name)));

            // Write rows
            foreach (var item in collection)
            {
                var values = properties.Select(p =>
                {
                    var value = p.GetValue(item, null);
                    // A null becomes an empty, unquoted field, while every other value is quoted,
                    // even an empty string. For example, He said "hi" becomes "He said ""hi""".
                    if (value == null) return "";
                    var str = value.ToString();
                    return "\"" + str.Replace("\"", "\"\"") + "\""; // Escape double quotes
                });

                csv.AppendLine(string.Join(",", values));
            }

            // Any existing file is overwritten. An empty collection still produces the header
            // line.
            File.WriteAllText(filePath, csv.ToString());
        }
    }
}
