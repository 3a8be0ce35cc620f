/*
 * Serves read-only package data and product command lines under api/packages by forwarding
 * requests to a package service and a cloud catalog service. Each action passes its body to the
 * base class's ExecuteServiceMethod or ExecuteServiceMethodAsync, together with a context string
 * that describes the operation. The supported-products and package-DTO endpoints first check the
 * product type. Undefined values get a 400, and defined types outside the catalog set get an empty
 * list without any service call. The two command-line endpoints fetch an SDP from the cloud
 * catalog, turn upstream ApiException statuses into 404 or 502 ConfigApiExceptions, then
 * base64-decode and parse the SDP XML to extract its main argument.
 */
using AlroRex.Cloud.Api.AppCat;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Helpers;
using AlroRex.Services.Interfaces;
using AlroRex.Utilities;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Dtos;
using velveren.Logger.Extensions;
using TorriLor;
using Swashbuckle.Swagger.Annotations;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Every Route below is appended to this prefix, so "supportedproducts" answers at
    /// api/packages/supportedproducts and "packages" at api/packages/packages.
    /// </summary>
    [RoutePrefix("api/packages")]
    public class PackageController : VelverenApiController
    {
        /// <summary>
        /// Supplies packages, supported products, supersedence chains, ADR evaluation and readiness
        /// waits; assigned once in the constructor.
        /// </summary>
        private readonly IPackageService _packageService;
        /// <summary>
        /// Used only by the two command-line endpoints to fetch SDPs.
        /// </summary>
        private readonly IVelverenCloudCatalogService _cloudCatalogService;
        /// <summary>
        /// Shared by both command-line endpoints as the message of their 404 responses.
        /// </summary>
        private const string NoCustomCommandLineMessage = "No custom command line is configured for this product.";
        /// <summary>
        /// Shared by both command-line endpoints as the message of their 502 responses.
        /// </summary>
        private const string CatalogUnavailableMessage = "The cloud catalog could not be reached to look up the custom command line for this product.";
        /// <summary>
        /// Built per controller instance rather than injected, and passed to
        /// SupportedProductHandler to build the vendor list.
        /// </summary>
        private readonly IVendorFactory _vendorFactory = new VelverenVendorFactory();

        /// <summary>
        /// Product types whose packages/supported products are served from the cloud catalog.
        /// Other valid types are answered locally with an empty list.
        /// </summary>
        private static readonly HashSet<ProductType> _catalogProductTypes = new HashSet<ProductType>
        {
            ProductType.WsusUpdate,
            ProductType.ConfigMgrApp,
            ProductType.IntuneApp,
            ProductType.IntuneUpdate
        };

        /// <summary>
        /// Called only after Enum.IsDefined has passed, so a false result means a defined type that
        /// is not served from the catalog, never an invalid value.
        /// </summary>
        private static bool IsCatalogProductType(ProductType productType) => _catalogProductTypes.Contains(productType);

        /// <summary>
        /// The base class receives the source's Token at construction, and that token is later used
        /// by the async waits and the catalog calls. The logger instance is created under this
        /// controller's name.
        /// </summary>
        public PackageController(IPackageService packageService,
            IVelverenCloudCatalogService cloudCatalogService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource) : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(PackageController)))
        {
            _packageService = packageService;
            _cloudCatalogService = cloudCatalogService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("supportedproducts")]
        public IHttpActionResult GetSupportedProducts(ProductType productType)
        {
            // The lambda returns its own BadRequest or Ok results; the trailing string names the
            // operation for the base wrapper.
            return ExecuteServiceMethod(() =>
            {
                // A numeric value with no ProductType member, for example 999, fails this check
                // and gets a 400 whose message shows the raw integer.
                if (!Enum.IsDefined(typeof(ProductType), productType))
                {
                    _logger?.LogDebug($"GetSupportedProducts rejected: productType '{(int)productType}' is not a defined ProductType value; returning 400 Bad Request.");
                    return BadRequest($"Product type '{(int)productType}' is not a valid product type.");
                }

                // This check must come after the IsDefined check so that a non-catalog type
                // returns an empty vendor list instead of a 400.
                if (!IsCatalogProductType(productType))
                {
                    // Valid ProductType but not a catalog-supported type: answered with an empty result.
                    _logger?.LogDebug($"GetSupportedProducts: productType '{productType}' is a valid but unsupported (custom/unknown) type for this endpoint; returning an empty result.");
                    return Ok(new List<TordeNia.Vendor>());
                }

                _logger?.LogDebug($"GetSupportedProducts: retrieving supported products for catalog productType '{productType}'.");
                // The service returns the raw supported products for the catalog type, and the
                // handler then turns them into the vendor result using the controller's factory
                // and logger.
                var supportedProducts = _packageService.GetSupportedProducts(productType);
                var result = SupportedProductHandler.GetSupportedProducts(_vendorFactory, supportedProducts, _logger);

                return Ok(result);
            }, $"while retrieving supported products of type {productType}");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("selectivesyncproducts")]
        public IHttpActionResult GetSelectiveSyncProducts()
        {
            return ExecuteServiceMethod(() =>
            {
                // Forwards the service's result with no input checks, because the action takes no
                // parameters.
                return Ok(_packageService.GetSelectiveSyncProducts());
            }, $"while retrieving selective sync products");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("packages")]
        public IHttpActionResult GetPackages(ProductType productType, string environmentId = "", [FromUri] List<Guid> productIds = null)
        {
            return ExecuteServiceMethod(() =>
            {
                // A null productIds list is logged with a count of 0.
                _logger?.LogDebug($"GetPackages called: productType={productType}, environmentId='{environmentId}', productIds count={productIds?.Count ?? 0}");

                // If no product IDs specified, return all packages
                if (productIds == null || productIds.Count == 0)
                {
                    // A missing or empty productIds list selects the overload without product
                    // filters; environmentId defaults to an empty string when not supplied.
                    return Ok(_packageService.GetPackages(productType, environmentId));
                }

                // Convert GUIDs to ProductFlags objects
                var productFlags = productIds
                    .Where(id => id != Guid.Empty)
                    .Select(id => new ProductFlags(id))
                    .ToList();
                
                // Guid.Empty entries are dropped before this call. For example,
                // productIds=[Guid.Empty] produces an empty productFlags list that still goes to
                // this filtered overload, not to the unfiltered one above.
                return Ok(_packageService.GetPackages(productType, productFlags, environmentId));
            }, $"while retrieving packages for product type {productType}");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("packagedtos")]
        public IHttpActionResult GetPackageDtos(ProductType productType, string vendorId = null, string productId = null)
        {
            return ExecuteServiceMethod(() =>
            {
                // Uses the same validation order as GetSupportedProducts: undefined values get a
                // 400 first, then non-catalog types get an empty result.
                if (!Enum.IsDefined(typeof(ProductType), productType))
                {
                    _logger?.LogDebug($"GetPackageDtos rejected: productType '{(int)productType}' is not a defined ProductType value; returning 400 Bad Request.");
                    return BadRequest($"Product type '{(int)productType}' is not a valid product type.");
                }

                if (!IsCatalogProductType(productType))
                {
                    // Valid ProductType but not a catalog-supported type: return an empty result
                    // instead of forwarding to the cloud catalog.
                    _logger?.LogDebug($"GetPackageDtos: productType '{productType}' is a valid but unsupported (custom/unknown) type for this endpoint; returning an empty result.");
                    // The empty list has the PackageDto element type, so callers get the same JSON
                    // array shape as a catalog answer.
                    return Ok(new List<PackageDto>());
                }

                _logger?.LogDebug($"GetPackageDtos: retrieving package dtos for catalog productType '{productType}'.");
                // vendorId and productId are passed through as given, including null when they are
                // omitted from the query.
                return Ok(_packageService.GetPackageDtos(productType, vendorId, productId));
            }, $"while retrieving package dtos for product type {productType}");
        }

        /// <summary>
        /// Gets the supersedence chain information for layered ConfigMgr packages.
        /// </summary>
        /// <returns>Dictionary mapping package IDs to their supersedence chain info</returns>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("supersedencechains")]
        public IHttpActionResult GetSupersedenceChains()
        {
            return ExecuteServiceMethod(() =>
            {
                // Returns the service's supersedence map unchanged.
                return Ok(_packageService.GetSupersedenceChains());
            }, $"while retrieving supersedence chains");
        }

        /// <summary>
        /// Returns the IDs of products whose cloud content is missing.
        /// </summary>
        /// <returns>Collection of product IDs.</returns>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("missingcloudcontent")]
        public IHttpActionResult GetProductIdsWithMissingCloudContent()
        {
            return ExecuteServiceMethod(() =>
            {
                // Returns the service's product ID collection unchanged.
                return Ok(_packageService.GetProductIdsWithMissingCloudContent());
            }, $"while retrieving product IDs with missing cloud content");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.IntuneRead)]
        [Route("evaluateadr")]
        [AllowReadOnlyUiSession]
        public IHttpActionResult EvaluateAdr([FromBody] EvaluateAdrDto evaluateAdr)
        {
            // This action is a POST gated by the IntuneRead role rather than PackageRead, and it
            // is marked for read-only UI sessions.
            return ExecuteServiceMethod(() =>
            {
                // The body check runs before the service call, so a missing request body never
                // reaches EvaluateAdr.
                ApiInputValidation.RequireBody(evaluateAdr, nameof(evaluateAdr));
                return Ok(_packageService.EvaluateAdr(evaluateAdr));
            }, $"while evaluating ADR rule for Intune Updates");
        }

        /// <summary>
        /// Blocks until the packages have been loaded.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("waitready")]
        public Task<IHttpActionResult> WaitForPackagesToBeReady()
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                // Waits on the controller-level token from the constructor, not on a per-request
                // token, and answers 200 with no body once the service signals readiness.
                await _packageService.WaitForPackagesToBeReady(_cancellationToken).ConfigureAwait(false);
                return Ok();
            }, $"while waiting for packages to be ready");
        }

        /// <summary>
        /// Blocks until the supported-products load has finished.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("waitsupportedproductsready")]
        public Task<IHttpActionResult> WaitForSupportedProductsToBeReady()
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                // Works like WaitForPackagesToBeReady, but for the supported-products load.
                await _packageService.WaitForSupportedProductsToBeReady(_cancellationToken).ConfigureAwait(false);
                return Ok();
            }, $"while waiting for supported products to be ready");
        }

        // ------------------------------------------------------------------
        // Cloud Catalog endpoints
        // ------------------------------------------------------------------

        // A 404 or a success status without a usable SDP both mean that no
        // command line is configured.
        private static bool IsSdpUnavailable(ApiException ex) =>
            ex.StatusCode == 404 || (ex.StatusCode >= 200 && ex.StatusCode <= 299);

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("customproductcommandline")]
        [SwaggerResponse(HttpStatusCode.NotFound, "No custom command line is configured for this product (the cloud catalog has no SDP for it yet).")]
        [SwaggerResponse(HttpStatusCode.BadGateway, "The cloud catalog could not be reached to look up the custom command line.")]
        public Task<IHttpActionResult> GetCustomProductCommandLine(string productId)
        {
            // Returns 200 with a string, possibly empty, or throws a ConfigApiException carrying
            // 404 or 502 for the base wrapper to handle.
            return ExecuteServiceMethodAsync(async () =>
            {
                // Checks productId before any catalog request is made.
                ApiInputValidation.RequireNonEmpty(productId, nameof(productId));
                AlroRex.Cloud.Api.AppCat.Sdp sdp;
                try
                {
                    // The filtered catch is listed first, so a 404 or any 2xx ApiException maps to
                    // 404. Any other ApiException status, for example 500 or 401, falls to the
                    // second catch and becomes 502. Exceptions that are not ApiExceptions
                    // propagate to ExecuteServiceMethodAsync.
                    sdp = await _cloudCatalogService.GetSdpByIdAsync(productId, _cancellationToken).ConfigureAwait(false);
                }
                catch (ApiException ex) when (IsSdpUnavailable(ex))
                {
                    _logger?.LogDebug($"Cloud catalog returned no usable SDP for product {productId} (upstream status {ex.StatusCode}: {ex.Message}); returning 404 (no custom command line configured).");
                    throw new ConfigApiException(NoCustomCommandLineMessage, 404);
                }
                catch (ApiException ex)
                {
                    _logger?.LogException($"Cloud catalog request for the SDP of product {productId} failed with upstream status {ex.StatusCode}.", ex);
                    throw new ConfigApiException(CatalogUnavailableMessage, 502);
                }

                // A null SDP means the catalog has nothing for the product, so it returns 404 just
                // like an upstream 404.
                if (sdp == null)
                {
                    _logger?.LogDebug($"Cloud catalog returned a null SDP for product {productId}; returning 404 (no custom command line configured).");
                    throw new ConfigApiException(NoCustomCommandLineMessage, 404);
                }
                // A present SDP with a null SdpXml yields 200 with an empty string, not 404; the
                // WinGet endpoint below treats this case as 404 instead.
                if (sdp.SdpXml == null)
                {
                    // The catalog has the product but no command line configured: an explicitly empty value.
                    return Ok(string.Empty);
                }

                // Assigned only inside the try block; every failure path returns earlier, so it is
                // always set when it reaches the final Ok.
                string commandLine;
                try
                {
                    // SdpXml holds base64 of UTF-8 XML. Decoding it, parsing with the true flag
                    // and reading GetMainArg(false) gives the command line. Any exception here,
                    // including a FormatException from bad base64 or a parse failure, is logged
                    // and answered with 200 and an empty string.
                    var xmlText = Encoding.UTF8.GetString(
                        Convert.FromBase64String(sdp.SdpXml));
                    var package = SoftwareDistributionHandler.ParseXml(
                        xmlText, true, _logger);
                    commandLine = package.GetMainArg(false);
                }
                catch (Exception ex)
                {
                    _logger?.LogException($"Failed to parse the SDP payload for product {productId}; returning an empty custom command line.", ex);
                    return Ok(string.Empty);
                }
                return Ok(commandLine);
            }, $"while retrieving custom product command line for product {productId}");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("wingetproductcommandline")]
        [SwaggerResponse(HttpStatusCode.NotFound, "No command line is configured for this WinGet product (the cloud catalog has no SDP for it yet).")]
        [SwaggerResponse(HttpStatusCode.BadGateway, "The cloud catalog could not be reached to look up the WinGet command line.")]
        public Task<IHttpActionResult> GetWinGetProductCommandLine(string catalogProductId, string categoryId)
        {
            // Uses the same status mapping and parse path as GetCustomProductCommandLine, but
            // looks up the latest SDP by catalog product and category.
            return ExecuteServiceMethodAsync(async () =>
            {
                // Both identifiers are checked before any catalog request.
                ApiInputValidation.RequireNonEmpty(catalogProductId, nameof(catalogProductId));
                ApiInputValidation.RequireNonEmpty(categoryId, nameof(categoryId));
                ExternalSdp sdp;
                try
                {
                    // This lookup returns an ExternalSdp rather than the Sdp type used by the
                    // custom endpoint.
                    sdp = await _cloudCatalogService.GetWinGetLatestSdpByCategoryIdAsync(catalogProductId, categoryId, _cancellationToken).ConfigureAwait(false);
                }
                catch (ApiException ex) when (IsSdpUnavailable(ex))
                {
                    // A 404 or 2xx ApiException from the WinGet lookup means no command line is
                    // configured, so it returns 404.
                    _logger?.LogDebug($"Cloud catalog returned no usable SDP for WinGet product {catalogProductId}/{categoryId} (upstream status {ex.StatusCode}: {ex.Message}); returning 404.");
                    throw new ConfigApiException(NoCustomCommandLineMessage, 404);
                }
                catch (ApiException ex)
                {
                    // Any other upstream ApiException status becomes 502 with the shared
                    // unavailable message.
                    _logger?.LogException($"Cloud catalog request for the SDP of WinGet product {catalogProductId}/{categoryId} failed with upstream status {ex.StatusCode}.", ex);
                    throw new ConfigApiException(CatalogUnavailableMessage, 502);
                }

                // Unlike the custom endpoint, an SDP whose SdpXml is null, empty or whitespace is
                // treated the same as a missing SDP and returns 404.
                if (sdp == null || string.IsNullOrWhiteSpace(sdp.SdpXml))
                {
                    _logger?.LogDebug($"Cloud catalog returned an empty SDP for WinGet product {catalogProductId}/{categoryId}; returning 404.");
                    throw new ConfigApiException(NoCustomCommandLineMessage, 404);
                }

                // Set only on the successful parse path; a failed decode or parse returns an empty
                // string before this value is used.
                string commandLine;
                try
                {
                    var xmlText = Encoding.UTF8.GetString(
                        Convert.FromBase64String(sdp.SdpXml));
                    // Uses the same decode and parse steps as the custom endpoint, and any
                    // exception in this block is logged and answered with 200 and an empty string.
                    var package = SoftwareDistributionHandler.ParseXml(
                        xmlText, true, _logger);
                    commandLine = package.GetMainArg(false);
                }
                catch (Exception ex)
                {
                    _logger?.LogException($"Failed to parse the SDP payload for WinGet product {catalogProductId}/{categoryId}; returning an empty command line.", ex);
                    return Ok(string.Empty);
                }
                return Ok(commandLine);
            }, $"while retrieving WinGet product command line for product {catalogProductId}/{categoryId}");
        }
    }
}
