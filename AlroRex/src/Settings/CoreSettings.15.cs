/*
 * Holds static state shared by every CoreSettings instance: a one-slot semaphore, two flags, a
 * restore cutoff, a service registry instance, the default settings filename and a cloud base URL.
 * It also declares two private helpers: a disposable scope that runs a restore action, and a
 * record that names an element by package source and product type, or by tenant.
 */
using AlroRex.ApplicationAssignment;
using AlroRex.Crypto;
using AlroRex.SoftwareRepoToolKit;
using TallaLin;
using TallaLin.Implementations;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Cloud;
using TordeNia.Gallery;
using TordeNia.Intune;
using velveren.Logger.Extensions;
using System;
using System.Threading;
using CylaTra;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Xml.Linq;
using System.Net.Http;
using static TordeNia.Enums;
using velveren.ScriptRunner.Shared.Models;

namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        /// <summary>
        /// An initial and maximum count of 1 lets at most one caller hold it at a time, and because
        /// it is static the limit spans all instances.
        /// </summary>
        private static readonly SemaphoreSlim _backupSemaphore = new SemaphoreSlim(1, 1);
        private static bool _loadingBackupSettings = false;
        private static bool _restoringIntuneAdr = false;

        private static readonly DateTime INTUNE_ADR_RESTORE_BACKUP_CUTOFF_DATE = new DateTime(2026, 3, 25, 0, 0, 0, DateTimeKind.Local);

        private static VelverenServiceRegistry _velverenRegistryProvider = new VelverenServiceRegistry();

        public static string DefaultSettingsFilename { get; private set; } = "Settings.xml";

        public static string CloudBaseUrl { get; set; } = "https://portal.publisher.example";

        private sealed class RegistryProviderScope : IDisposable
        {
            private Action _restore;

            internal RegistryProviderScope(Action restore)
            {
                _restore = restore;
            }

            public void Dispose()
            {
                // Interlocked.Exchange swaps in null atomically, so the restore action runs at
                // most once, even if Dispose is called again or from two threads at once.
                Interlocked.Exchange(ref _restore, null)?.Invoke();
            }
        }

        private class ElementInfo
        {
            public ElementInfo(string elementName, PackageSource packageSource, ProductType productType)
            {
                ElementName = elementName;
                PackageSource = packageSource;
                ProductType = productType;
            }

            /// <summary>
            /// With this constructor PackageSource and ProductType stay null, and with the other
            /// TenantId stays null, so the nullable properties show which form built the instance.
            /// </summary>
            public ElementInfo(string elementName, Guid tenantId)
            {
                ElementName = elementName;
                TenantId = tenantId;
            }

            public string ElementName { get; set; }
            public PackageSource? PackageSource { get; set; }
            public ProductType? ProductType { get; set; }
            public Guid? TenantId { get; set; }
        }

        /// <summary>
        /// Static and initially null, so a single element is shared by all instances.
        /// </summary>
        static XElement settingElement = null;

    }
}
