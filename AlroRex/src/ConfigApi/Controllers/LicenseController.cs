using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// The service's licence for the settings programs (LicenseClient), answered by the licence
    /// service and its cache.
    /// </summary>
    [RoutePrefix("api/license")]
    public class LicenseController : VelverenApiController
    {
        private readonly ILicenseService _licenseService;

        public LicenseController(ILicenseService licenseService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(LicenseController)))
        {
            _licenseService = licenseService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.LicenseRead)]
        [Route("getlicense")]
        public Task<IHttpActionResult> GetLicenseAsync()
        {
            return ExecuteServiceMethodAsync(
                async () => (IHttpActionResult)Ok(await _licenseService.GetLicense().ConfigureAwait(false)),
                "while reading the licence");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.LicenseRead)]
        [Route("getfeatureflags")]
        public Task<IHttpActionResult> GetFeatureFlagsAsync()
        {
            return ExecuteServiceMethodAsync(
                async () => (IHttpActionResult)Ok(await _licenseService.GetFeatureFlags().ConfigureAwait(false)),
                "while reading the licence's feature flags");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.LicenseRead)]
        [Route("fingerprint")]
        public Task<IHttpActionResult> GetLicenseFingerprintAsync()
        {
            return ExecuteServiceMethodAsync(
                () => Task.FromResult<IHttpActionResult>(Ok(_licenseService.GetCachedLicenseFingerprint())),
                "while reading the licence fingerprint");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.LicenseRead)]
        [Route("test")]
        public Task<IHttpActionResult> TestCatalogUrlAsync()
        {
            return ExecuteServiceMethodAsync(
                async () => (IHttpActionResult)Ok(await _licenseService.TestCatalogUrl().ConfigureAwait(false)),
                "while testing the catalog address of the licence");
        }
    }
}
