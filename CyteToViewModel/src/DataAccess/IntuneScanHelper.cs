using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Intune;
using CyteTo.Wrapper;
using TordeNia;
using TordeNia.Intune;

namespace CyteTo.DataAccess
{
    /// <summary>
    /// The Intune scan dialog's Graph access: signs in with the dialog's app registration through the given proxy,
    /// and counts the devices on which Intune detected each product.
    /// </summary>
    public class IntuneScanHelper
    {
        /// <summary>The Graph permission that reading the detected apps needs.</summary>
        private const string DetectedAppsPermission = "DeviceManagementManagedDevices.Read.All";

        private readonly IntuneScanSettingWrapper _settings;
        private readonly IntuneProxy _intuneProxy;
        private IntuneServer _intuneServer;

        public IntuneScanHelper(IntuneScanSettingWrapper settings, IntuneProxy intuneProxy)
        {
            _settings = settings;
            _intuneProxy = intuneProxy;
        }

        public bool Authorized { get; private set; }

        public bool Connected { get; private set; }

        /// <summary>
        /// Signs in; a failed sign-in throws and leaves Connected false. A token without the detected-apps
        /// permission still connects, but is not Authorized.
        /// </summary>
        public async Task Connect()
        {
            var authentication = new TenantAuth
            {
                ApplicationId = _settings.IntuneApplicationId,
                ApplicationSecret = _settings.IntuneApplicationSecret,
                Authority = _settings.IntuneAuthority,
                AuthenticationUrl = _settings.IntuneAuthenticationUrl,
                GraphBaseUrl = _settings.IntuneBaseUrl
            };
            _intuneServer = IntuneServerBuilder.Create(authentication).WithIntuneProxy(_intuneProxy).BuildWithoutContentUploadCapability(false);
            var roles = await Task.Run(() => _intuneServer.ConnectAndGetRoles(authentication)).ConfigureAwait(false);
            Connected = true;
            Authorized = !IntuneRoleValidator.Validate(roles.Select(r => r.Value), new[] { DetectedAppsPermission }).Any();
        }

        /// <summary>
        /// Replaces each product's detected apps and count with what Intune detects now: the Windows apps whose
        /// name and version match the product's patterns, and the sum of their device counts.
        /// </summary>
        public async Task<IEnumerable<ManagedApp>> ScanIntune(List<ManagedApp> managedApps)
        {
            foreach (var managedApp in managedApps)
            {
                managedApp.DetectedApps = new List<DetectedApp>();
                managedApp.Count = 0;
            }

            foreach (var detectedApp in await _intuneServer.GetDetectedAppsAsync().ConfigureAwait(false))
            {
                foreach (var managedApp in ManagedApp.TestIsManagedApp(managedApps, detectedApp.displayName, detectedApp.version, detectedApp.platform))
                {
                    managedApp.DetectedApps.Add(detectedApp);
                    managedApp.Count += detectedApp.deviceCount;
                }
            }

            return managedApps;
        }
    }
}
