/*
 * Writes a download collection to a UTF-8 CSV file, replacing any existing file, with a header row
 * and then one row per item. Fields are separated by the current culture's list separator. Vendor
 * and product names are wrapped in quotes when they contain that separator.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;
using TorriLor;
using TordeNia;
using TordeNia.Internet;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace NorviNor
{
    public class CsvHelper
    {
        internal static void SaveAsCsv(ref string filepath, ref WebDownloadCollection dataToExport)
        {
            using (var writer = new StreamWriter(filepath, false, Encoding.UTF8))
            {
                // Excel decides between ';' and ',' by the regional list separator.
                var separator = GetListSeparator();
                // The header has seven columns, in the same order as the fields written for each
                // row below.
                writer.WriteLine("Vendor" + separator + "Product" + separator + "Domain" + separator + "Protocol" + separator + "Port" + separator + "Reason" + separator + "Status Code");
                foreach (var item in dataToExport.GetItems())
                {
                    // If building a row throws, for example because a vendor or product name is
                    // null and the Contains call fails, the empty catch skips that item and
                    // writing carries on.
                    try
                    {
                        writer.WriteLine(string.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}{10}{11}{12}", QuoteDataContainingSeparator(item.VendorName, separator), separator, QuoteDataContainingSeparator(item.ProductName, separator), separator, item.DomainName, separator, item.Protocol, separator, item.Port, separator,
                            item.Target == WebDownload.DownloadTarget.Binary ? "binary download" : "icon download", separator, item.LastHttpStatusCode));
                    }
                    catch { }
                }
            }
        }

        private static string GetListSeparator()
        {
            try
            {
                return CultureInfo.CurrentCulture.TextInfo.ListSeparator;
            }
            catch { }
            // If reading the culture throws, the separator falls back to a comma.
            return ",";
        }

        private static string QuoteDataContainingSeparator(string data, string separator)
        {
            // With separator "," the name "A, B" is returned as "\"A, B\"", while "AB" is returned
            // unchanged.
            if (!data.Contains(separator))
            {
                return data;
            }

            return "\"" + data + "\"";
        }
    }
}
