using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// The product filter indices of api/filters (FilterClient), built by the package service from
    /// its catalog cache, per product type and, for a tenant, per environment, and rebuilt on request.
    /// </summary>
    [RoutePrefix("api/filters")]
    public class FilterController : VelverenApiController
    {
        private readonly IPackageService _packageService;

        public FilterController(IPackageService packageService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(FilterController)))
        {
            _packageService = packageService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("filterindex")]
        public Task<IHttpActionResult> GetProductFilterIndexAsync(ProductType productType, string environmentId = null)
        {
            return ExecuteServiceMethodAsync(() =>
            {
                EnumParameterValidator.EnsureDefined(productType, nameof(productType));
                return Task.FromResult<IHttpActionResult>(Ok(GetIndex(productType, environmentId).ToDto()));
            }, "while reading a product filter index");
        }

        /// <summary>True when the current index of the product type has another id than the caller's.</summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("newfilteravailable")]
        public Task<IHttpActionResult> IsNewFilterIndexAvailableAsync(ProductType productType, Guid currentFilterIndexId, string environmentId = null)
        {
            return ExecuteServiceMethodAsync(() =>
            {
                EnumParameterValidator.EnsureDefined(productType, nameof(productType));
                return Task.FromResult<IHttpActionResult>(Ok(GetIndex(productType, environmentId).Id != currentFilterIndexId));
            }, "while checking for a new product filter index");
        }

        /// <summary>The package service builds the index anew from its current caches and flags.</summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.PackageRead)]
        [Route("rebuild")]
        public Task<IHttpActionResult> RebuildFilterIndicesAsync()
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                await _packageService.RebuildProductFilterIndexAsync(_cancellationToken).ConfigureAwait(false);
                return Ok();
            }, "while rebuilding the product filter indices");
        }

        private Services.ProductTree.ProductFilterIndex GetIndex(ProductType productType, string environmentId)
        {
            return string.IsNullOrEmpty(environmentId)
                ? _packageService.GetProductFilterIndex(productType)
                : _packageService.GetProductFilterIndex(productType, environmentId);
        }
    }
}
