using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using TordeNia;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// The service's settings for the settings programs (SettingsConfigApiClient): read, save and
    /// import the CoreSettings, the cloud connection and the per-product flags, all through the
    /// core settings service. A refused save or import answers with its status code and Message.
    /// </summary>
    [RoutePrefix("api/coresettings")]
    public class CoreSettingsController : VelverenApiController
    {
        private readonly ICoreSettingsService _coreSettingsService;

        public CoreSettingsController(ICoreSettingsService coreSettingsService, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(CoreSettingsController)))
        {
            _coreSettingsService = coreSettingsService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsRead)]
        [Route("")]
        public Task<IHttpActionResult> GetAsync()
        {
            return Run(() => Ok(_coreSettingsService.GetCoreSettings()), "while reading the settings");
        }

        /// <summary>Saves the settings; success answers with the save's warnings.</summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("")]
        public Task<IHttpActionResult> SaveAsync([FromBody] CoreSettings coreSettings)
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(coreSettings, "settings");
                var result = await _coreSettingsService.SaveCoreSettingsAsync(coreSettings).ConfigureAwait(false);
                return result.Success
                    ? Ok(result.Warnings)
                    : Refused(result.StatusCode, result.ServerMessage ?? result.UserMessage);
            }, "while saving the settings");
        }

        /// <summary>Imports settings; the answer tells whether the import first needs the operator's consent to drop secrets.</summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("import")]
        public Task<IHttpActionResult> ImportAsync([FromBody] CoreSettings coreSettings, bool allowSecretLoss = false)
        {
            return Run(() =>
            {
                ApiInputValidation.RequireBody(coreSettings, "settings");
                var result = _coreSettingsService.ImportCoreSettings(coreSettings, allowSecretLoss);
                return result.Success || result.RequiresSecretLossConfirmation
                    ? Ok(new { result.Success, result.RequiresSecretLossConfirmation, result.DroppedSecretCount, result.Warnings })
                    : Refused(result.StatusCode, result.ServerMessage ?? result.UserMessage);
            }, "while importing settings");
        }

        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionWrite)]
        [Route("cloudconfig")]
        public Task<IHttpActionResult> UpdateCloudConfigAsync([FromBody] CloudConfigDto cloudConfig)
        {
            return Run(() =>
            {
                ApiInputValidation.RequireBody(cloudConfig, "cloud configuration");
                return Ok(_coreSettingsService.UpdateCloudConfig(cloudConfig));
            }, "while updating the cloud configuration");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsRead)]
        [Route("productflags")]
        public Task<IHttpActionResult> GetProductFlagsAsync(ProductType target, PackageSource packageSource, Guid? productId = null, Guid? tenantId = null, Guid? configId = null)
        {
            return Run(() =>
            {
                EnumParameterValidator.EnsureDefined(target, nameof(target));
                return Ok(_coreSettingsService.GetProductFlags(target, packageSource, productId, tenantId, configId));
            }, "while reading product flags");
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsRead)]
        [Route("productflags/all")]
        public Task<IHttpActionResult> GetAllProductsFlagsAsync()
        {
            return Run(() => Ok(_coreSettingsService.GetAllProductsFlags()), "while reading all product flags");
        }

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/pause")]
        public Task<IHttpActionResult> UpdatePauseFlagAsync([FromBody] PauseFlag flag) => UpdateFlag(flag, _coreSettingsService.UpdatePauseFlag);

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/republish")]
        public Task<IHttpActionResult> UpdateRepublishFlagAsync([FromBody] RepublishFlag flag) => UpdateFlag(flag, _coreSettingsService.UpdateRepublishFlag);

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/republish/all")]
        public Task<IHttpActionResult> UpdateRepublishFlagsAsync([FromBody] RepublishFlag flag) => UpdateFlag(flag, _coreSettingsService.UpdateRepublishFlags);

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/recreatedetection")]
        public Task<IHttpActionResult> UpdateRecreateDetectionFlagAsync([FromBody] RecreateDetectionFlag flag) => UpdateFlag(flag, _coreSettingsService.UpdateRecreateDetectionFlag);

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/recreatedetection/all")]
        public Task<IHttpActionResult> UpdateRecreateDetectionFlagsAsync([FromBody] RecreateDetectionFlag flag) => UpdateFlag(flag, _coreSettingsService.UpdateRecreateDetectionFlags);

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/publishnow")]
        public Task<IHttpActionResult> UpdatePublishNowFlagAsync([FromBody] PublishNowFlag flag) => UpdateFlag(flag, _coreSettingsService.UpdatePublishNowFlag);

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/publishnow/all")]
        public Task<IHttpActionResult> UpdatePublishNowFlagsAsync([FromBody] PublishNowFlag flag) => UpdateFlag(flag, _coreSettingsService.UpdatePublishNowFlags);

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/reset")]
        public Task<IHttpActionResult> ResetProductFlagsAsync([FromBody] ResetFlag flag) => UpdateFlag(flag, _coreSettingsService.ResetProductFlags);

        [HttpPut, Authorize, AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite), Route("productflags/reset/all")]
        public Task<IHttpActionResult> ResetAllProductFlagsAsync([FromBody] ResetFlag flag) => UpdateFlag(flag, _coreSettingsService.ResetAllProductFlags);

        private Task<IHttpActionResult> UpdateFlag<TFlag>(TFlag flag, Func<TFlag, bool> update) where TFlag : class
        {
            return Run(() =>
            {
                ApiInputValidation.RequireBody(flag, typeof(TFlag).Name);
                return Ok(update(flag));
            }, $"while updating a {typeof(TFlag).Name}");
        }

        private Task<IHttpActionResult> Run(Func<IHttpActionResult> action, string errorMessage)
        {
            return ExecuteServiceMethodAsync(() => Task.FromResult(action()), errorMessage);
        }

        private IHttpActionResult Refused(int? statusCode, string message)
        {
            return Content(statusCode >= 400 && statusCode <= 599 ? (HttpStatusCode)statusCode.Value : HttpStatusCode.InternalServerError, new { Message = message });
        }
    }
}
