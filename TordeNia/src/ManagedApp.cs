/*
 * Represents a managed product built from a Product's name and its SQL LIKE search filters, and
 * matches discovered application names and versions against those filters. TestIsManagedApp
 * rewrites each filter into a Visual Basic Like pattern and keeps the apps whose include, exclude
 * and version rules all pass. The four-argument overload first drops anything whose platform is
 * not Windows. The class also acts as an IApplicationSummary that reports no version.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using evlaDex.Shared;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using TordeNia.ApplicationDiscovery;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia
{
	public class ManagedApp : Model<ManagedApp>, IApplicationSummary
	{
		public List<DetectedApp> DetectedApps { get; set; } = new List<DetectedApp>();


		public List<DeviceAppInstance> DeviceInstances { get; set; } = new List<DeviceAppInstance>();


		public string ApplicationName { get; set; } = string.Empty;


		public string VendorName { get; set; } = string.Empty;


		public string Language { get; set; } = string.Empty;


		public string SqlExcludeFilter { get; set; } = string.Empty;


		public string SqlIncludeFilter { get; set; } = string.Empty;


		public string SqlVersionInclude { get; set; } = string.Empty;


		public int Count
		{
			get;
			set;
		}

		public bool IsSelected
		{
			get;
			set;
		}

		public Guid? ProductId
		{
			get;
			set;
		}

		public ScriptRunnerEnums.SQLSearchTargets SqlSearchTarget
		{
			get;
			set;
		}

		string IApplicationSummary.ApplicationVersion
		{
			get
			{
				return string.Empty;
			}
			set
			{
			}
		}

		int IApplicationSummary.DeviceCount => Count;

		public ManagedApp()
		{
		}

		public ManagedApp(Product product, string vendorName)
		{
			ProductId = product.ProductId;
			ApplicationName = product.Name;
			VendorName = vendorName;
			SqlIncludeFilter = product.SqlSearchInclude;
			SqlVersionInclude = product.SqlSearchVersionInclude;
			SqlExcludeFilter = product.SqlSearchExclude;
			SqlSearchTarget = product.SqlSearchTarget;
			IsSelected = product.Enabled;
			Language = product.Language;
			DetectedApps = new List<DetectedApp>();
		}

		public static IEnumerable<ManagedApp> TestIsManagedApp(IEnumerable<ManagedApp> loopThrough, string productNameToCheck, string productVersionToCheck)
		{
			// In each filter, % becomes * and _ becomes ?, and CompareMethod.Text makes matching
			// case-insensitive; other Like characters such as # or [ keep their Like meaning. A
			// blank name or version skips the exclude or version test, but the include test always
			// runs. Example: include "Foo%" becomes "Foo*" and matches "foo viewer".
			return from a in loopThrough
				where (string.IsNullOrWhiteSpace(productNameToCheck) || !LikeOperator.LikeString(productNameToCheck, a.SqlExcludeFilter.Replace("%", "*").Replace("_", "?"), CompareMethod.Text)) && (string.IsNullOrWhiteSpace(productVersionToCheck) || LikeOperator.LikeString(productVersionToCheck, a.SqlVersionInclude.Replace("%", "*").Replace("_", "?"), CompareMethod.Text)) && LikeOperator.LikeString(productNameToCheck, a.SqlIncludeFilter.Replace("%", "*").Replace("_", "?"), CompareMethod.Text)
				select a;
		}

		public static IEnumerable<ManagedApp> TestIsManagedApp(IEnumerable<ManagedApp> loopThrough, string productNameToCheck, string productVersionToCheck, string productPlatformToCheck)
		{
			// The platform is compared ignoring case, so "windows" passes. Any other value, null
			// included, returns an empty sequence after a debug log; the null-conditional call
			// does nothing when no logger is attached.
			if (!string.Equals(productPlatformToCheck, "Windows", StringComparison.OrdinalIgnoreCase))
			{
				ModelsLog.Debug?.Invoke("Skipping " + productNameToCheck + " as it is not a Windows application.");
				return Enumerable.Empty<ManagedApp>();
			}
			return from a in loopThrough
				where (string.IsNullOrWhiteSpace(productNameToCheck) || !LikeOperator.LikeString(productNameToCheck, a.SqlExcludeFilter.Replace("%", "*").Replace("_", "?"), CompareMethod.Text)) && (string.IsNullOrWhiteSpace(productVersionToCheck) || LikeOperator.LikeString(productVersionToCheck, a.SqlVersionInclude.Replace("%", "*").Replace("_", "?"), CompareMethod.Text)) && LikeOperator.LikeString(productNameToCheck, a.SqlIncludeFilter.Replace("%", "*").Replace("_", "?"), CompareMethod.Text)
				select a;
		}

		public override ManagedApp Clone()
		{
			ManagedApp managedApp = (ManagedApp)MemberwiseClone();
			// The list is rebuilt with cloned items, so the copy's detected apps are independent,
			// while DeviceInstances still refers to the same list as the original.
			managedApp.DetectedApps = new List<DetectedApp>();
			foreach (DetectedApp detectedApp in DetectedApps)
			{
				managedApp.DetectedApps.Add(detectedApp.Clone());
			}
			return managedApp;
		}

		public override string ToString()
		{
			if (!string.IsNullOrEmpty(ApplicationName))
			{
				// Example: ApplicationName "Editor" with Count 12 gives "Editor (12)".
				return $"{ApplicationName} ({Count})";
			}
			return base.ToString();
		}
	}
}
