/*
 * Static state shared by every CoreSettings instance: the default settings file name, the cloud
 * portal base address, a one-slot semaphore with backup and restore flags, a cutoff timestamp, a
 * registry provider guarded by its own lock object, and a cached settings element.
 */
using System;
using System.Xml.Linq;
using TallaLin.Implementations;
using static PelbeFen.Enums;
using System.Threading;

namespace AlroRex.Settings
{
	/// <summary>Publishing service configuration data.</summary>
	public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
	{
		public static string DefaultSettingsFilename { get; private set; } = "Settings.xml";

		public static string CloudBaseUrl { get; set;} = "https://portal.rallatix.com";

		/// <summary>
		/// Initial and maximum count are both one, so at most one caller holds it at a time.
		/// </summary>
		private static readonly SemaphoreSlim _backupSemaphore = new SemaphoreSlim(1, 1);
		private static bool _loadingBackupSettings = false;
		private static bool _restoringIntuneAdr = false;
		private static readonly DateTime INTUNE_ADR_RESTORE_BACKUP_CUTOFF_DATE = new DateTime(2026, 03, 25, 0, 0, 0, DateTimeKind.Local);

		/// <summary>
		/// Each constructor fills one identity: an element name with a package source and product
		/// type, or an element name with a tenant id, leaving the other fields null.
		/// </summary>
		private class ElementInfo
		{
			public ElementInfo(string elementName, PackageSource packageSource, ProductType productType)
			{
				ElementName = elementName;
				PackageSource = packageSource;
				ProductType = productType;
				TenantId = null;
			}

			public ElementInfo(string elementName, Guid tenantId)
			{
				ElementName = elementName;
				PackageSource = null;
				ProductType = null;
				TenantId = tenantId;
			}

			public string ElementName { get; set; }
			public PackageSource? PackageSource { get; set; }
			public ProductType? ProductType { get; set; }
			public Guid? TenantId { get; set; }
        }
		private static VelverenServiceRegistry _velverenRegistryProvider = new VelverenServiceRegistry();
		private static readonly object _registryProviderLock = new object();

		private sealed class RegistryProviderScope : IDisposable
		{
			private Action _restore;

			internal RegistryProviderScope(Action restore)
			{
				_restore = restore;
			}

			public void Dispose()
			{
				// Exchange clears the action before running it, so the restore runs at most once
				// even if Dispose is called repeatedly or from several threads at once.
				Interlocked.Exchange(ref _restore, null)?.Invoke();
			}
		}

		private static XElement settingElement = null;
	}
}
