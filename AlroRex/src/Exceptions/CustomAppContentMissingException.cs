/*
 * Exception recording which product's source file is missing, keeping the vendor, product name,
 * optional product id and the server's detail text as properties for callers to report.
 */
using System;

namespace AlroRex.Exceptions
{
    /// <summary>
    /// Thrown when the cloud reports a custom app source file that is absent from storage.
    /// </summary>
    public class CustomAppContentMissingException : Exception
    {
        public CustomAppContentMissingException(string vendor, string productName, Guid? productId, string serverDetail, Exception innerException)
            : base(BuildMessage(productName, serverDetail), innerException)
        {
            Vendor = vendor;
            ProductName = productName;
            ProductId = productId;
            ServerDetail = serverDetail;
        }

        public string Vendor { get; }
        public string ProductName { get; }
        public Guid? ProductId { get; }
        public string ServerDetail { get; }

        private static string BuildMessage(string productName, string serverDetail)
        {
            // A null, empty or whitespace product name falls back to a generic phrase;
            // serverDetail is stored but is not part of the message.
            var product = string.IsNullOrWhiteSpace(productName) ? "This custom app" : productName;
            return $"The source file for custom app '{product}' is missing from cloud storage. Repair (re-upload) it in the RallaTix cloud portal, then run another sync to clear this indicator.";
        }
    }
}
