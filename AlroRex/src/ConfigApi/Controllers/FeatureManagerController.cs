using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Feature enablement of api/feature (FeatureManagerClient), answered by the feature manager
    /// service from the licence, the registry and the preview setting.
    /// </summary>
    [RoutePrefix("api/feature")]
    public class FeatureManagerController : VelverenApiController
    {
        private readonly IFeatureManagerService _featureManagerService;

        public FeatureManagerController(IFeatureManagerService featureManagerService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(FeatureManagerController)))
        {
            _featureManagerService = featureManagerService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.FeatureRead)]
        [Route("enablement")]
        public Task<IHttpActionResult> GetFeatureEnablementAsync()
        {
            return ExecuteServiceMethodAsync(
                async () => Ok(await _featureManagerService.GetFeatureEnablement().ConfigureAwait(false)),
                "while reading the feature enablement");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.FeatureRead)]
        [Route("enablement/{feature}")]
        public Task<IHttpActionResult> GetFeatureEnablementAsync(FeatureFlags feature)
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                EnumParameterValidator.EnsureDefined(feature, nameof(feature));
                return Ok(await _featureManagerService.GetFeatureEnablement(feature).ConfigureAwait(false));
            }, "while reading a feature's enablement");
        }

        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("previewfeatures")]
        public Task<IHttpActionResult> PreviewFeaturesAsync([FromBody] bool enablePreviewFeatures)
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                await _featureManagerService.PreviewFeatures(enablePreviewFeatures).ConfigureAwait(false);
                return Ok();
            }, "while switching the preview features");
        }
    }
}
