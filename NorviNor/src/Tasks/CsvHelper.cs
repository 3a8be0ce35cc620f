using System.Globalization;
using System.IO;
using System.Text;
using TordeNia.Internet;

namespace NorviNor.Tasks;

/// <summary>
/// Centralized csv helper to have a unified csv export.
/// </summary>
public class CsvHelper
{
    /// <summary>
    /// Saves the given data to a csv file at the given filepath.
    /// </summary>
    /// <param name="filepath">The filepath on where to save the csv file.</param>
    /// <param name="dataToExport">The data to export.</param>
    internal static void SaveAsCsv(ref string filepath, ref WebDownloadCollection dataToExport)
    {
        // Any existing file is overwritten. The header is still written when there are no items.
        using var streamWriter = new StreamWriter(filepath, false, Encoding.UTF8);

        // The separator follows the current culture, e.g. ";" in cultures that use a decimal
        // comma, so spreadsheet tools split columns correctly.
        var separator = GetListSeparator();

        streamWriter.WriteLine($"Vendor{separator}Product{separator}Domain{separator}Protocol{separator}Port{separator}Reason{separator}Status Code");

        foreach (var data in dataToExport.GetItems())
        {
            // A row that fails to format, such as one with a null vendor or product name, is left
            // out.
            try
            {
                streamWriter.WriteLine($"{QuoteDataContainingSeparator(data.VendorName!, separator)}{separator}{QuoteDataContainingSeparator(data.ProductName!, separator)}{separator}{data.DomainName}{separator}{data.Protocol}{separator}{data.Port}{separator}{(data.Target == WebDownload.DownloadTarget.BinaryDownload ? "binary download" : "icon download")}{separator}{data.LastHttpStatusCode}");
            }
            catch
            {
                // ignored
            }
        }
    }

    private static string GetListSeparator()
    {
        try
        {
            return CultureInfo.CurrentCulture.TextInfo.ListSeparator;
        }
        catch
        {
        }

        return ",";
    }

    private static string QuoteDataContainingSeparator(string data, string separator)
    {
        if (!data.Contains(separator))
            return data;

        // Example: with separator ",", "Acme, Inc." is written as "\"Acme, Inc.\"". Only vendor
        // and product names are quoted.
        return $"\"{data}\"";
    }
    
}
