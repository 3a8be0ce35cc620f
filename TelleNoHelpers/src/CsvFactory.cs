using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using TelleNo.Helpers;

namespace RallaTix_CsvFactory
{
    /// <summary>
    /// Writes the settings programs' CSV exports: a report of typed rows (one column per public
    /// property, through CsvHelper) or a grid's rows under given column titles.
    /// </summary>
    public static class CsvFactory
    {
        public static void SaveCsvReport<T>(string fileName, IList<T> data)
        {
            CsvHelper.ExportToCsv(data, fileName);
        }

        public static void SaveCsvData(string fileName, IEnumerable<string> columnTitles, IEnumerable<IEnumerable<string>> data)
        {
            var csv = new StringBuilder();
            csv.AppendLine(string.Join(",", columnTitles.Select(Quote)));
            foreach (var row in data)
            {
                csv.AppendLine(string.Join(",", row.Select(Quote)));
            }

            File.WriteAllText(fileName, csv.ToString(), Encoding.UTF8);
        }

        private static string Quote(string value)
        {
            return value == null ? string.Empty : "\"" + value.Replace("\"", "\"\"") + "\"";
        }
    }

    /// <summary>
    /// One row of the managed-application export, in this column order: whether the product is
    /// enabled, the product, its vendor and how many devices have it.
    /// </summary>
    public class ExportedData
    {
        [CsvHelper(Order = 1)]
        public bool IsSelected { get; set; }

        [CsvHelper(Order = 2)]
        public string Product { get; set; }

        [CsvHelper(Order = 3)]
        public string Vendor { get; set; }

        [CsvHelper(Order = 4)]
        public int Count { get; set; }
    }
}
