/*
 * Serves the api/cloudconnection endpoints that report and test the link between this machine and
 * the publisher, each guarded by Authorize plus a local group role check. Every action hands off
 * to an injected service or helper, wraps the result in Ok, and turns any exception into a 500
 * that carries the exception. The key endpoint builds its identity details locally: the assembly
 * version, the machine identifier, the license key and a public key. The read endpoints ask the
 * publisher users service, and the status endpoint reduces its answer to a fixed three-way label.
 */
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigMgr;
using AlroRex.Crypto;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using TordeNia;
using System;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;

namespace AlroRex.ConfigApi.Controllers
{
    [RoutePrefix("api/cloudconnection")]
    public class CloudConnectionController : VelverenApiController
    {
        /// <summary>
        /// Key name passed to CryptographyProvider, so every call to the key endpoint reads the
        /// same named key from the configured key provider.
        /// </summary>
        private const string _keyName = "Velveren";

        private readonly ICoreSettingsService _coreSettingsService;
        private readonly IVelverenPublisherAuthUsersService _velverenUsersService;
        private readonly AppMigrationDbHelper _appMigrationDbHelper;

        /// <summary>
        /// The injected CancellationTokenSource's token goes to the base class, and the actions
        /// pass it to their service calls, so cancelling that source cancels pending lookups; the
        /// logger is named after this controller.
        /// </summary>
        public CloudConnectionController(
            ICoreSettingsService coreSettingsService,
            IVelverenPublisherAuthUsersService velverenUsersService,
            AppMigrationDbHelper appMigrationDbHelper,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(CloudConnectionController)))
        {
            _coreSettingsService = coreSettingsService;
            _velverenUsersService = velverenUsersService;
            _appMigrationDbHelper = appMigrationDbHelper;
        }

        /// <summary>
        /// Creates or updates the publisher connection keys.
        /// </summary>
        /// <returns>An HTTP status code and an optional message.</returns>
        [HttpPut]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionWrite)]
        public async Task<IHttpActionResult> CreatePublisherConnectionKeysAsync()
        {
            try
            {
                CoreSettings coreSettings = _coreSettingsService.GetCoreSettings();

                // The provider is disposed when the using block ends, after the response body has
                // taken its public key.
                using (CryptographyProvider crypto = new CryptographyProvider(CoreSettings.KeyProvider, _keyName, _logger))
                {
                    // The version comes from the executing assembly, so it reports the build
                    // hosting this controller; the license comes from the core settings read just
                    // above.
                    CloudConnectionDto body = new CloudConnectionDto()
                    {
                        PublisherVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString(),
                        Id = Telemetry.Telemetry.GetMachineIdentifier(),
                        LicenseId = coreSettings.LicenseKey,
                        PublicKey = crypto.PublicKey
                    };

                    return Ok(body);
                }
            }
            catch (Exception ex)
            {
                // A failure in reading settings, opening the key provider or building the body
                // ends here as a 500 carrying the exception.
                return InternalServerError(ex);
            }
        }

        /// <summary>
        /// Gets the current publisher connection details.
        /// </summary>
        /// <returns>The publisher connection information, or an HTTP error status code.</returns>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionRead)]
        public async Task<IHttpActionResult> GetConnectionAsync()
        {
            try
            {
                // The connection object is returned as the service supplies it, including the
                // Connected and IsConfigured flags that the status endpoint also reads.
                PublisherConnection result = await _velverenUsersService.GetPublisherConnectionAsync(_cancellationToken);

                return Ok(result);
            }
            catch (Exception ex)
            {
                return InternalServerError(ex);
            }
        }

        /// <summary>
        /// Tests the publisher connection.
        /// </summary>
        /// <returns>An HTTP status code and an optional message.</returns>
        [HttpGet]
        [Route("test")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionRead)]
        public async Task<IHttpActionResult> TestConnectionAsync()
        {
            try
            {
                // The service's boolean is returned with 200 either way, so a failed test shows as
                // false rather than as an error status; only an exception gives 500.
                bool result = await _velverenUsersService.TestPublisherConnectionAsync(_cancellationToken);

                return Ok(result);
            }
            catch (Exception ex)
            {
                return InternalServerError(ex);
            }
        }

        /// <summary>
        /// Gets the current cloud connection status as a typed DTO.
        /// Maps PublisherConnection status to a stable, typed API response.
        /// </summary>
        /// <returns>Typed status representation, or loosely-typed 500 error.</returns>
        [HttpGet]
        [Route("status")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.ServiceActionRead, VelverenRole.CoreSettingsRead)]
        public async Task<IHttpActionResult> GetConnectionStatusAsync()
        {
            try
            {
                // If the service returned null, the flag read below would throw and the catch
                // would answer 500.
                PublisherConnection connection = await _velverenUsersService.GetPublisherConnectionAsync(_cancellationToken);

                string statusText;

                // Connected is checked first, so a connected link reads "Connected" whatever
                // IsConfigured says; not connected but configured gives "Disconnected"; both false
                // give "Not Configured".
                if (connection.Connected)
                {
                    statusText = "Connected";
                }
                else if (connection.IsConfigured)
                {
                    statusText = "Disconnected";
                }
                else
                {
                    statusText = "Not Configured";
                }

                // The raw flags travel alongside the label, so callers can branch on them instead
                // of parsing the text.
                CloudConnectionStatusDto statusDto = new CloudConnectionStatusDto
                {
                    Connected = connection.Connected,
                    IsConfigured = connection.IsConfigured,
                    StatusText = statusText
                };

                return Ok(statusDto);
            }
            catch (Exception ex)
            {
                return InternalServerError(ex);
            }
        }

        /// <summary>
        /// Lightweight live count of new apps (not in Publisher and not dismissed) discovered in the last migration scan.
        /// </summary>
        [HttpGet]
        [Route("migration/discovered-count")]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CloudConnectionRead)]
        public async Task<IHttpActionResult> GetMigrationDiscoveredCountAsync()
        {
            try
            {
                // The count comes from the migration helper's query; zero is a normal 200 result,
                // not an error.
                int count = await _appMigrationDbHelper.GetApplicationCountAsync(_cancellationToken);

                return Ok(count);
            }
            catch (Exception ex)
            {
                return InternalServerError(ex);
            }
        }
    }
}
