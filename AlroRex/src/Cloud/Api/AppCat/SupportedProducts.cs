namespace AlroRex.Cloud.Api.AppCat
{
    /// <summary>The custom (or WinGet) supported products of a customer, as the catalog cloud API returns them.</summary>
    public class SupportedProducts
    {
        /// <summary>The supported-products XML, Base64-encoded; empty when the customer has none.</summary>
        public string SupportedProductXml { get; set; }
    }
}
