/*
 * Local-admin web API actions that manage this node's cloud connection. One POST returns the
 * machine's identity and public key, another stores the customer id, keys, connection name and
 * region in settings, GET reports the current connection, and DELETE removes the key and clears
 * those settings. Both settings writers take the same global named mutex, reload the settings,
 * change them and save, so concurrent writers do not overwrite each other. Any exception becomes a
 * 500 response, and the store action also logs it.
 */
using AlroRex;
using AlroRex.Api;
using AlroRex.Api.DTOs;
using AlroRex.Cloud.Api.Geo;
using AlroRex.Crypto;
using TallaLin.Implementations;
using VellaRix;
using TordeNia;
using System;
using System.Reflection;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using CryptographyProvider = AlroRex.Crypto.CryptographyProvider;
using AlroRex.Settings;

namespace AlroRex.Api.Controllers
{
    public class CloudConnectionController : VelverenApiController
    {
        // The key name that the Config API's CloudConnectionController gives the same key provider.
        private const string _keyName = "Velveren";

        public CloudConnectionController() : base()
        {
        }

        #region Actions - Public

        /// <summary>
        /// Api endpoint to secure the connection.
        /// Route: POST api/cloudconnection
        /// Creates and stores the keys needed for the connection.
        /// Returns a CloudConnectionDto for the current publisher.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalAdmin]
        public async Task<IHttpActionResult> PostAsync()
        {
            try
            {
                // Opens the key under the fixed key name that DeleteAsync also uses, so the public
                // key returned here is the key DeleteAsync later deletes by that name.
                using (CryptographyProvider keys = new CryptographyProvider(CoreSettings.KeyProvider, _keyName, null))
                {
                    CloudConnectionDto cloudConnection = new CloudConnectionDto
                    {
                        PublisherVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString(),
                        Id = Telemetry.Telemetry.GetMachineIdentifier(),
                        LicenseId = _settings.LicenseKey,
                        PublicKey = keys.PublicKey
                    };

                    return Ok(cloudConnection);
                }
            }
            catch (Exception ex)
            {
                return InternalServerError(ex);
            }
        }

        /// <summary>
        /// Api endpoint to set the Customer Id
        /// Route: POST api/cloudconnection/{customerId}
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalAdmin]
        public async Task<IHttpActionResult> PostAsync(string customerId, [FromUri]string publicKey1, [FromUri]string publicKey2, [FromUri]string connectionName, [FromBody]Region region)
        {
            try
            {
                // Every argument must be non-empty and the region non-null; otherwise the request
                // ends with 400 and the settings stay untouched.
                if (string.IsNullOrEmpty(customerId) || string.IsNullOrEmpty(publicKey1) || string.IsNullOrEmpty(publicKey2) || string.IsNullOrEmpty(connectionName) || region == null)
                {
                    return BadRequest("All parameters are required");
                }

                // DeleteAsync takes the same lock name, so a save and a clear cannot interleave.
                using (new MutexProvider("Global\\VelverenSettingsLock", 30000, nameof(PostAsync)))
                {
                    // Reloading first means the save starts from the latest stored settings rather
                    // than a stale in-memory copy.
                    ServiceLocator.Settings.Reload();
                    ServiceLocator.Settings.ConnectionName = HttpUtility.UrlDecode(connectionName);
                    ServiceLocator.Settings.CustomerId = customerId;
                    // Reverses the client's encoding: the value is URL-decoded, then any leftover
                    // %2B is turned back into +.
                    ServiceLocator.Settings.PublicKey1 = HttpUtility.UrlDecode(publicKey1).Replace("%2B", "+");
                    ServiceLocator.Settings.PublicKey2 = HttpUtility.UrlDecode(publicKey2).Replace("%2B", "+");
                    // Blocks until the base URLs for the region are set, so Save runs after them
                    // and still inside the lock.
                    Task.Run(() => ServiceLocator.CloudProxy.SetBaseUrls(region)).GetAwaiter().GetResult();
                    ServiceLocator.Settings.Save();
                }

                return Ok();
            }
            catch (Exception ex)
            {
                Logger.WriteException("while updating the cloud configuration", ex, Logger.Severity.Warning);
                return InternalServerError(ex);
            }
        }

        /// <summary>
        /// Api endpoint to get the publisher's current connection to the service.
        /// Route: GET api/cloudconnection
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalAdmin]
        public async Task<IHttpActionResult> GetAsync()
        {
            try
            {
                // The connection state comes from the cloud proxy, not from the stored settings.
                PublisherConnection publisherConnection = await _cloudProxy.GetPublisherConnectionAsync();
                return Ok(publisherConnection);
            }
            catch (Exception ex)
            {
                return InternalServerError(ex);
            }
        }

        /// <summary>
        /// Api endpoint to remove the connection to the service from this node.
        /// Route: DELETE api/cloudconnection
        /// </summary>
        [HttpDelete]
        [Authorize]
        [AuthorizeLocalAdmin]
        public async Task<IHttpActionResult> DeleteAsync()
        {
            try
            {
                Logger.Write("Removing cloud connection keys");
                // The key is deleted before the settings are touched, so it is gone even if the
                // settings update fails afterward.
                CryptographyProvider.DeleteKey(CoreSettings.KeyProvider, _keyName, null);

                Logger.Write("Clearing cloud connection settings");

                using (new MutexProvider("Global\\VelverenSettingsLock", 30000, nameof(DeleteAsync)))
                {
                    ServiceLocator.Settings.Reload();
                    // Disconnect runs while the connection settings still hold their values, and
                    // it finishes before they are blanked and saved.
                    Task.Run(() => _cloudProxy.Disconnect()).GetAwaiter().GetResult();

                    ServiceLocator.Settings.ConnectionName = string.Empty;
                    ServiceLocator.Settings.CustomerId = string.Empty;
                    ServiceLocator.Settings.PublicKey1 = string.Empty;
                    ServiceLocator.Settings.PublicKey2 = string.Empty;
                    ServiceLocator.Settings.Save();
                }
                return Ok();
            }
            catch (Exception ex)
            {
                return InternalServerError(ex);
            }
        }
        #endregion
    }
}
