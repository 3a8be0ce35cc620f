/*
 * Fetches the supported-products payload from the cloud client and turns it into a vendor
 * collection without letting a failure reach the caller. A first continuation decodes the payload
 * from Base64 to a UTF-8 XML string. A second continuation hands that string and the injected
 * vendor factory to SupportedProductHandler. Failures in the fetch or decode step become an empty
 * string, and anything thrown later is caught around the await, so callers get either the parsed
 * collection or an empty one.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.OpenAPIs.Exceptions;
using VellaRix;
using TordeNia;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories.Interfaces;
using AlroRex.Utilities;

namespace MelviLio
{
    public class SupportedVendorsRepository : ISupportedVendorsRepository
    {
        private readonly ISupportedProductsClient _supportedProductsClient;
        /// <summary>
        /// Passed to SupportedProductHandler, so it decides which concrete Vendor and Product types
        /// the parsed XML becomes.
        /// </summary>
        private readonly IVendorFactory _vendorFactory;

        public SupportedVendorsRepository(
            ISupportedProductsClient supportedProductsClient, IVendorFactory vendorFactory)
        {
            _supportedProductsClient = supportedProductsClient;
            _vendorFactory = vendorFactory;
        }

        /// <summary>
        ///     Gets the supported vendors from the cloud related the capability and nature of integration.
        /// </summary>
        /// <param name="capability">Where are the vendors gonna be used. i.e: Console, Cloud, Custom Website.</param>
        /// <param name="acceptIntuneInstallonly">If Intune or Install Only.</param>
        /// <returns>List of <see cref="Vendor" />.</returns>
        public async Task<SupportedVendorCollection> GetSupportedVendors(
            Product.Capabilities capability, bool acceptIntuneInstallonly)
        {
            try
            {
                Logger.Write(
                    $"Getting the list of vendors and custom products from the Cloud [Capability: {capability}] [AcceptIntuneInstallOnly: {acceptIntuneInstallonly}]", Logger.Severity.Information);
                
                // ContinueWith with default options runs whether the request succeeded or failed,
                // so a failed fetch only surfaces when x.Result is read inside the try below.
                var result = await this._supportedProductsClient.GetSupportedProductsAsync().
                    // getting xml as string
                                       ContinueWith(
                                            x =>
                                            {
                                                try
                                                {
                                                    // The XML arrives as a Base64 field. Decoding it
                                                    // gives bytes that are read as UTF-8, and malformed
                                                    // Base64 throws into the catches below.
                                                    return Encoding.UTF8.GetString(
                                                        Convert.FromBase64String(x.Result.SupportedProductXml));
                                                }
                                                catch (ApiException ex) when (ex.StatusCode == 404)
                                                {
                                                    Logger.Write(
                                                        $"No custom vendors or products found in Northwind Cloud. [Capability: {capability}] [AcceptIntuneInstallOnly: {acceptIntuneInstallonly}]", Logger.Severity.Warning);

                                                    return string.Empty;
                                                }
                                                catch (Exception ex)
                                                {
                                                    // A known empty-payload message on the inner
                                                    // exception means nothing is published, so an empty
                                                    // string is returned without logging an error.
                                                    if (ex.InnerException?.Message ==
                                                        "An empty XML payload was retrieved from the cloud. If there are no applications published then this is expected.")
                                                    {
                                                        return string.Empty;
                                                    }
                                                    Logger.WriteException(
                                                        "while getting the list of vendors",
                                                        ex, Logger.Severity.Errors);
                                                }

                                                // Other failures are logged and also fall through to
                                                // an empty string, so the second continuation always
                                                // receives a string rather than a fault.
                                                return String.Empty;
                                            })
                                       // getting list of vendors
                                       .ContinueWith(
                                            x => new SupportedVendorCollection(
                                                SupportedProductHandler.GetSupportedVendors(_vendorFactory, x.Result, capability, acceptIntuneInstallonly,
                                                    false)));

                return result;
            }
            catch (Exception ex)
            {
                // Catches exceptions rethrown at the await, such as one from
                // SupportedProductHandler in the second continuation, so the method still returns
                // an empty collection instead of throwing.
                Logger.WriteException(
                    $"while getting the list of vendors based on [Capability: {capability}] [AcceptIntuneInstallOnly: {acceptIntuneInstallonly}]", ex, Logger.Severity.Errors);
                
                // we don't want to break the application in any circumstances related to the file  with the list of vendors
                return new SupportedVendorCollection();
            }
        }
    }
}
