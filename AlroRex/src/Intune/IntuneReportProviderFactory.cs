/*
 * Keeps one IntuneReportProvider per tenant authority behind a process-wide singleton, so each
 * tenant's report cache lasts across calls. GetInstance lazily creates the singleton, and
 * GetProvider looks up or creates the pooled provider keyed by TenantAuth.Authority; both run
 * under the same static lock.
 */
using System.Collections.Generic;
using AlroRex.Intune.Interfaces;
using VellaRix;
using TordeNia.Intune;

namespace AlroRex.Intune
{
    public class IntuneReportProviderFactory
    {
        /// <summary>
        /// This one lock guards both creation of the singleton and every read or write of
        /// _providerPool.
        /// </summary>
        private static object _lock = new object();
        private static IntuneReportProviderFactory _instance;
        private readonly Dictionary<string, IntuneReportProvider> _providerPool = new Dictionary<string, IntuneReportProvider>();

        private IntuneReportProviderFactory() {}

        public static IntuneReportProviderFactory GetInstance()
        {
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
        /// intuneProxy and GraphBaseUrl are used only on the first call for an authority; later
        /// calls get that first provider even if they pass a different proxy.
        /// </summary>
        public IntuneReportProvider GetProvider(TenantAuth tenantAuth, IIntuneProxy intuneProxy)
        {
            // The pool is locked, so concurrent calls for a new tenant share one provider.
            lock (_lock)
            {
                if (!_providerPool.ContainsKey(tenantAuth.Authority))
                {
                    Logger.Write("Creating a new IntuneReportProvider for Tenant: " + tenantAuth.Authority);
                    _providerPool.Add(tenantAuth.Authority, new IntuneReportProvider(intuneProxy, tenantAuth.GraphBaseUrl));
                }

                return _providerPool[tenantAuth.Authority];
            }
        }
    }
}
