/*
 * Combines capability flags, product counts and product-name lists across one list of Vendor
 * objects by asking each vendor and merging the answers. Every query walks Vendors at call time,
 * so the results follow whatever the list holds. An empty list yields false, zero, SystemOnly or
 * an empty list.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia
{
	public class AllVendors : Model<AllVendors>
	{
		public static readonly Guid AllVendorsId = new Guid("A11FE4D0-2500-0000-0000-000000000000");

		public const string AllVendorsKey = "AllVendors";

		/// <summary>
		/// Vendors returns this same list, so callers who add or remove through that property
		/// change this collection directly.
		/// </summary>
		private List<Vendor> _allVendorList = new List<Vendor>();

		public bool SupportDeleteDesktopShortcut => Vendors.Any((Vendor v) => v.SupportDeleteDesktopShortcut());

		public bool SupportDisableSelfUpdate => Vendors.Any((Vendor v) => v.SupportDisableSelfUpdate());

		public bool SupportsLogging => Vendors.Any((Vendor v) => v.SupportLogging());

		/// <summary>
		/// Returns UserOnly as soon as any product of any vendor is UserOnly or Both, and
		/// SystemOnly otherwise. Both is never returned, so a mix of per-user and system products
		/// still reports UserOnly.
		/// </summary>
		public ScriptRunnerEnums.InstallationBehavior SupportsUserInstall
		{
			get
			{
				foreach (Vendor vendor in Vendors)
				{
					foreach (Product product in vendor.Products)
					{
						ScriptRunnerEnums.InstallationBehavior installationBehavior = product.InstallationBehavior;
						if (installationBehavior == ScriptRunnerEnums.InstallationBehavior.UserOnly || installationBehavior == ScriptRunnerEnums.InstallationBehavior.Both)
						{
							return ScriptRunnerEnums.InstallationBehavior.UserOnly;
						}
					}
				}
				return ScriptRunnerEnums.InstallationBehavior.SystemOnly;
			}
		}

		public IList<Vendor> Vendors => _allVendorList;

		public int GetProductCountWithDeleteShortcutSupport()
		{
			return Vendors.Sum((Vendor v) => v.GetProductCountWithDeleteShortcutSupport());
		}

		public int GetProductCountWithKillSwitchSupport()
		{
			return Vendors.Sum((Vendor v) => v.GetProductCountWithKillSwitchSupport());
		}

		public int GetProductCountWithSelfUpdaterSupport()
		{
			return Vendors.Sum((Vendor v) => v.GetProductCountWithSelfUpdaterSupport());
		}

		public int GetProductCountWithSkipSwitchSupport()
		{
			return Vendors.Sum((Vendor v) => v.GetProductCountWithSkipSwitchSupport());
		}

		/// <summary>
		/// Joins each vendor's list in vendor order. A name that appears under several vendors is
		/// kept each time, not deduplicated.
		/// </summary>
		public List<string> GetProductListWithDeleteShortcutSupport()
		{
			List<string> list = new List<string>();
			foreach (Vendor vendor in Vendors)
			{
				list.AddRange(vendor.GetProductListWithDeleteShortcutSupport());
			}
			return list;
		}

		public List<string> GetProductListWithManualDownload()
		{
			List<string> list = new List<string>();
			foreach (Vendor vendor in Vendors)
			{
				list.AddRange(vendor.GetProductListWithManualDownload());
			}
			return list;
		}

		public List<string> GetProductListWithSelfUpdaterSupport()
		{
			List<string> list = new List<string>();
			foreach (Vendor vendor in Vendors)
			{
				list.AddRange(vendor.GetProductListWithSelfUpdaterSupport());
			}
			return list;
		}
	}
}
