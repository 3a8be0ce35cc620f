using AlroRex.Audit;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Exceptions;
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Notifications;
using AlroRex.Providers;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using BeldaVia;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using System.Xml.Linq;
using TordeNia;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// The service's settings for the settings programs (SettingsConfigApiClient): read, save and
    /// import the CoreSettings, the cloud connection and the per-product flags, all through the
    /// core settings service. A refused save or import answers with its status code and Message.
    /// The webhook, e-mail and OAuth tests answer a failed delivery with Success false and its message.
    /// </summary>
    [RoutePrefix("api/coresettings")]
    public class CoreSettingsController : VelverenApiController
    {
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly INotificationMailService _notificationMailService;
        private readonly GraphMailTokenProvider _graphMailTokenProvider;
        private readonly UiSessionHubClient _uiSessionHubClient;
        private readonly IUiSessionService _uiSessionService;

        public CoreSettingsController(ICoreSettingsService coreSettingsService, INotificationMailService notificationMailService, GraphMailTokenProvider graphMailTokenProvider, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource, UiSessionHubClient uiSessionHubClient = null, IUiSessionService uiSessionService = null)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(CoreSettingsController)))
        {
            _coreSettingsService = coreSettingsService;
            _notificationMailService = notificationMailService;
            _graphMailTokenProvider = graphMailTokenProvider;
            _uiSessionHubClient = uiSessionHubClient;
            _uiSessionService = uiSessionService;
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsRead)]
        [Route("")]
        public Task<IHttpActionResult> GetAsync()
        {
            return Run(() => Ok(_coreSettingsService.GetCoreSettings()), "while reading the settings");
        }

        /// <summary>
        /// Saves the settings; success answers with the save's warnings and is broadcast to the
        /// settings windows as SettingsApplied.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("")]
        public Task<IHttpActionResult> SaveAsync([FromBody] CoreSettings coreSettings)
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(coreSettings, "settings");
                var changes = CoreSettingsDiff.Compare(_coreSettingsService.GetCoreSettings(), coreSettings);
                var result = await _coreSettingsService.SaveCoreSettingsAsync(coreSettings).ConfigureAwait(false);
                if (result.Success)
                {
                    NotifySettingsApplied(changes);
                }
                return result.Success
                    ? Ok(result.Warnings)
                    : Refused(result.StatusCode, result.ServerMessage ?? result.UserMessage);
            }, "while saving the settings");
        }

        /// <summary>
        /// Names the session the save came from (its X-VELVEREN-UI-Session-Id header), that
        /// session's user and machine, and the revision the save advanced to.
        /// </summary>
        private void NotifySettingsApplied(IReadOnlyList<AuditChange> changes)
        {
            string originSessionId = Request?.Headers.TryGetValues(UiSessionHeaders.SessionId, out IEnumerable<string> values) == true ? values.FirstOrDefault() : null;
            UiSessionInfo session = _uiSessionService?.GetStatus().ActiveSessions.FirstOrDefault(s => s.SessionId == originSessionId);
            _uiSessionHubClient?.NotifySettingsApplied(new UiSettingsAppliedEvent
            {
                Settings = new SettingsAppliedInfo
                {
                    OriginSessionId = originSessionId,
                    UserName = session?.UserName ?? User?.Identity?.Name,
                    MachineName = session?.MachineName,
                    AppliedUtc = DateTime.UtcNow,
                    Revision = _coreSettingsService.SettingsRevision,
                    Changes = changes.Select(c => new SettingsFieldChange { Name = c.Name, OldValue = c.OldValue, NewValue = c.NewValue, IsSecret = c.IsSecret }).ToList()
                }
            });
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

        /// <summary>Sends the core's test card to the webhook in the body, saved or not.</summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("testwebhook")]
        public Task<IHttpActionResult> TestWebhookAsync([FromBody] WebhookTestRequestDto request)
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(request?.Webhook, "webhook");
                var error = await TryAsync(() => _notificationMailService.SendTestWebhookAsync(request.Webhook.WebHook,
                    Notificator.GetTeamsTestMessage(request.Message ?? string.Empty), _cancellationToken), "while sending a test webhook").ConfigureAwait(false);
                return Ok(new WebhookTestResultDto { Success = error == null, ErrorMessage = error });
            }, "while testing a webhook");
        }

        /// <summary>Sends a test mail with the mail settings in the body, saved or not.</summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("testemail")]
        public Task<IHttpActionResult> TestEmailAsync([FromBody] EmailTestRequestDto request)
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(request, "e-mail test");
                var error = await TryAsync(() => _notificationMailService.SendTestMailAsync(request.MailSettings, _cancellationToken), "while sending a test e-mail").ConfigureAwait(false);
                return Ok(new EmailTestResultDto { Success = error == null, ErrorMessage = error });
            }, "while testing e-mail");
        }

        /// <summary>
        /// Acquires the Graph mail token as the mail service does (from the saved OAuth settings) and
        /// reads the Mail.Send application role from it.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("testoauthpermission")]
        public Task<IHttpActionResult> TestOAuthPermissionAsync([FromBody] EmailTestRequestDto request)
        {
            return ExecuteServiceMethodAsync(async () =>
            {
                ApiInputValidation.RequireBody(request, "OAuth permission test");
                string token = null;
                var error = await TryAsync(async () => token = await _graphMailTokenProvider.GetTokenAsync(_cancellationToken).ConfigureAwait(false), "while testing the OAuth mail permission").ConfigureAwait(false);
                if (error == null && string.IsNullOrEmpty(token))
                {
                    error = "No Graph token could be acquired; check the OAuth mail settings.";
                }
                var result = new OAuthPermissionTestResultDto { AuthenticationSucceeded = error == null, ErrorMessage = error };
                result.HasMailSendPermission = result.AuthenticationSucceeded && JwtTokenHelper.GetRolesFromToken(token, _logger).Any(role => role.Value == "Mail.Send");
                return Ok(result);
            }, "while testing the OAuth mail permission");
        }

        /// <summary>Saves the end-user notification texts where the packages take them from: the tenant's file, or the global one without a tenant.</summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("notificationlocalization")]
        public Task<IHttpActionResult> SaveNotificationLocalizationAsync([FromBody] string localizationXml, string tenantId = null)
        {
            return Run(() =>
            {
                ApiInputValidation.RequireNonEmpty(localizationXml, "localization XML");
                var fileName = LocalizationFileName(tenantId);
                var folder = Directory.CreateDirectory(Path.Combine(CylaTra.FileSystem.GetCurrentDirectory(), LOCALIZATION_FOLDER));
                XDocument.Parse(localizationXml).Save(Path.Combine(folder.FullName, fileName));
                return Ok();
            }, "while saving the notification localization");
        }

        /// <summary>
        /// Readies the end-user notification's preview as the settings program's form did: this session's
        /// notification settings with the defer policy in the body, the company logo beside the program
        /// (removed when none is set) and the test copy of the tenant's, or the global, notification texts.
        /// A failed logo or test copy is logged and the preview still goes on.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CoreSettingsWrite)]
        [Route("notificationpreview")]
        public Task<IHttpActionResult> PrepareNotificationPreviewAsync([FromBody] NotificationPreviewRequestDto request)
        {
            return Run(() =>
            {
                ApiInputValidation.RequireBody(request, "notification preview");
                var localization = LocalizationFileName(request.TenantId);
                UiNotificationHelper.WriteNotificationSettings(new Arguments(new[] { "/ApplicationName=*ApplicationName*" })
                {
                    ApplicationName = "*ApplicationName*",
                    OrganizationName = string.IsNullOrWhiteSpace(request.OrganizationName) ? string.Empty : request.OrganizationName,
                    KillProcessList = new List<string> { "*Test*" },
                    UserNotificationTimeOut = 30,
                    NotificationPolicy = ScriptRunnerEnums.NotificationPolicy.AllowDefer,
                    DeferPolicy = request.DeferPolicy,
                    DeferCount = request.DeferCount,
                    DeferUntil = request.DeferUntil,
                    DeferPolicyDefaultAction = request.DeferPolicyDefaultAction
                }, ScriptRunnerEnums.EngineMode.Notification, request.SessionId, false);

                var logo = new FileInfo(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "CompanyLogo"));
                try
                {
                    if (!string.IsNullOrWhiteSpace(request.CompanyLogoPath))
                    {
                        new FileInfo(request.CompanyLogoPath).CopyTo(logo.FullName, true);
                    }
                    else if (logo.Exists)
                    {
                        logo.Delete();
                    }
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while copying the company logo for the notification preview", ex);
                }

                try
                {
                    var directory = CylaTra.FileSystem.GetCurrentDirectory();
                    new FileInfo(Path.Combine(directory, LOCALIZATION_FOLDER, localization)).CopyTo(Path.Combine(directory, "Test_NotificationLocalization.xml"), true);
                }
                catch (Exception ex)
                {
                    _logger?.LogException("while copying the localized strings for the notification preview", ex);
                }
                return Ok();
            }, "while preparing the notification preview");
        }

        /// <summary>The tenant's notification texts file, or the global one without a tenant; an id that is no tenant id is refused.</summary>
        private static string LocalizationFileName(string tenantId)
        {
            if (string.IsNullOrEmpty(tenantId))
            {
                return LOCALIZATION_GLOBAL_SETTINGS_FILENAME;
            }
            if (!Guid.TryParse(tenantId, out var tenant))
            {
                throw new ConfigApiException($"The 'tenantId' value '{tenantId}' is not a tenant id.", (int)HttpStatusCode.BadRequest);
            }
            return $"{tenant}.xml";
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

        /// <summary>Runs a test; null when it passed, else the failure's message (logged).</summary>
        private async Task<string> TryAsync(Func<Task> test, string errorMessage)
        {
            try
            {
                await test().ConfigureAwait(false);
                return null;
            }
            catch (Exception ex) when (!(ex is OperationCanceledException))
            {
                _logger?.LogException(errorMessage, ex);
                return ex.Message;
            }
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
