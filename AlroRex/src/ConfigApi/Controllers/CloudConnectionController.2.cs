/*
 * Serves the cloud connection endpoints under api/cloudconnection. One action builds a connection
 * descriptor from the running assembly version, the machine identifier, the licence key and a
 * provider public key. The others forward to the publisher auth users service or to the migration
 * database helper. Every action turns any exception into a 500 response carrying that exception.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigMgr;
using AlroRex.Crypto;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Services;
using AlroRex.Settings;
using TordeNia;
using System;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    [RoutePrefix("api/cloudconnection")]
    public class CloudConnectionController : VelverenApiController
    {
        /// <summary>
        /// Passed as the key name each time the cryptography provider is created below.
        /// </summary>
        private const string _keyName = "Velveren";

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IVelverenPublisherAuthUsersService _velverenUsersService;
        private readonly AppMigrationDbHelper _appMigrationDbHelper;

        /// <summary>
        /// The base class receives only the token of the injected source, so cancelling that source
        /// cancels the service calls below; the logger is created under this controller's name.
        /// </summary>
        public CloudConnectionController(ICoreSettingsService coreSettingsService, IVelverenPublisherAuthUsersService velverenUsersService, AppMigrationDbHelper appMigrationDbHelper, IEventAggregator eventAggregator, ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource) : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(CloudConnectionController)))
        {
            _coreSettingsService = coreSettingsService;
            _velverenUsersService = velverenUsersService;
            _appMigrationDbHelper = appMigrationDbHelper;
        }

        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionWrite)]
        public async Task<IHttpActionResult> CreatePublisherConnectionKeysAsync()
        {
            try
            {
                // Only the licence key is read from this settings object; the key provider comes
                // from the static CoreSettings.KeyProvider instead.
                var coreSettings = _coreSettingsService.GetCoreSettings();
                using CryptographyProvider cryptographyProvider = new(CoreSettings.KeyProvider, _keyName, this.AppDataFolderPath);
                // The using declaration keeps the provider alive until the end of the try block,
                // so PublicKey is read before the provider is disposed.
                var authConnection = new CloudConnectionDto
                {
                    PublisherVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString(),
                    Id = UsageService.GetMachineIdentifier(),
                    LicenseId = coreSettings.LicenseKey,
                    PublicKey = cryptographyProvider.PublicKey
                };

                return Ok(authConnection);
            }
            catch (Exception ex)
            {
                // Any failure above, including one while creating the provider, becomes a 500
                // carrying the exception.
                return this.InternalServerError(ex);
            }
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionRead)]
        public async Task<IHttpActionResult> GetConnectionAsync()
        {
            try
            {
                // The service result is sent back unchanged as a 200 body.
                var authConnection = await _velverenUsersService.GetPublisherConnectionAsync(_cancellationToken);
                return Ok(authConnection);
            }
            catch (Exception ex)
            {
                return this.InternalServerError(ex);
            }
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionRead)]
        [Route("test")]
        public async Task<IHttpActionResult> TestConnectionAsync()
        {
            try
            {
                // The test outcome is only the response body: a failed test that does not throw
                // still gives a 200, and only exceptions give a 500.
                var success = await _velverenUsersService.TestPublisherConnectionAsync(_cancellationToken);
                return Ok(success);
            }
            catch (Exception ex)
            {
                return this.InternalServerError(ex);
            }
        }

        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionRead)]
        [Route("migration/discovered-count")]
        public async Task<IHttpActionResult> GetMigrationDiscoveredCountAsync()
        {
            try
            {
                // The application count from the migration database helper is returned as the
                // body, under the same read roles as the connection lookups.
                var count = await _appMigrationDbHelper.GetApplicationCountAsync(_cancellationToken);
                return Ok(count);
            }
            catch (Exception ex)
            {
                return this.InternalServerError(ex);
            }
        }
    }
}
