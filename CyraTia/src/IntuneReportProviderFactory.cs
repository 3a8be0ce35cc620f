/*
 * Keeps one process-wide factory that caches report providers keyed by tenant authority, so
 * repeated requests for a tenant reuse one provider. Singleton creation and pool lookup or insert
 * both run under the same lock.
 */
using System.Collections.Generic;
using VellaRix;
using TordeNia.Intune;

namespace CyraTia
{
    public class IntuneReportProviderFactory
    {
        private static IntuneReportProviderFactory _instance;

        private readonly Dictionary<string, IntuneReportProvider> _providerPool = new Dictionary<string, IntuneReportProvider>();

        private IntuneReportProviderFactory() { }

        private static object _lock = new object();
        public static IntuneReportProviderFactory GetInstance()
        {
            // Locking around the null check keeps concurrent first callers from each creating
            // their own instance.
            lock (_lock)
            {
                if (_instance == null)
                {
                    _instance = new IntuneReportProviderFactory();
                }
                return _instance;
            }
        }


        /// <summary>
        /// For an authority already pooled, the proxy and GraphBaseUrl arguments are ignored and
        /// the first-created provider is returned.
        /// </summary>
        public IntuneReportProvider GetProvider(TenantAuth tenantAuth, IIntuneProxy intuneProxy)
        {
            lock (_lock)
            {
                if (!_providerPool.ContainsKey(tenantAuth.Authority))
                {
                    Logger.Write("Creating a new IntuneReportProvider for Tenant: " + tenantAuth.Authority);

                    _providerPool.Add(tenantAuth.Authority,new IntuneReportProvider(intuneProxy,tenantAuth.GraphBaseUrl));
                }
                return _providerPool[tenantAuth.Authority];
            }
        }
    }
}
