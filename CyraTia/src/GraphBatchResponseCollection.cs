/*
 * Models the entries of a Graph batch reply, with one class per payload kind, each sharing id,
 * status and headers from GraphResponseBase. Each kind implements IDataSelector, so
 * GraphBatchResponseCollection can flatten a whole reply into one list of its output type through
 * GetSummary. Every kind adds data only when its status is 200; any other status adds nothing, so
 * failed requests drop out of the summary.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace CyraTia
{
	public class GraphBatchResponseCollection<TInput, TOuput> where TInput : IDataSelector<TOuput>
	{
		public List<TInput> responses { get; set; } = new List<TInput>();

		/// <summary>
		/// Concatenates each entry's GetData result in list order, and an empty responses list
		/// yields an empty result. For example, three detected-app entries holding 2, 0 and 5 apps
		/// give a list of 7.
		/// </summary>
		public List<TOuput> GetSummary()
		{
			List<TOuput> result = new List<TOuput>();

			foreach (TInput entry in responses)
			{
				result.AddRange(entry.GetData());
			}

			return result;
		}
	}

	public class GraphResponseBase
	{
		public class headersType
		{
			/// <summary>
			/// Maps the reply header names "OData-Version" and "Content-Type", which are not valid
			/// C# identifiers.
			/// </summary>
			[JsonProperty(PropertyName = "OData-Version")]
			public string version { get; set; } = string.Empty;

			[JsonProperty(PropertyName = "Content-Type")]
			public string contentType { get; set; } = string.Empty;
		}

		public int id { get; set; }
		public int status { get; set; }
		public headersType headers { get; set; }
	}

	public class DetectedAppsResponse : GraphResponseBase, IDataSelector<DetectedApp>
	{
		public class bodyType
		{
			[JsonProperty(PropertyName = "@odata.context")]
			public string context { get; set; } = string.Empty;

			public string deviceName { get; set; } = string.Empty;

			public List<DetectedApp> detectedApps { get; } = new List<DetectedApp>();
		}

		public bodyType body { get; set; }

		public List<DetectedApp> GetData()
		{
			// Returns the body's own list rather than a copy, so changes to the result show up in
			// the body.
			return (status == 200) ? body.detectedApps : new List<DetectedApp>();
		}

		public override string ToString()
		{
			return body == null ? base.ToString() : $"{body.detectedApps.Count} detected Apps on {body.deviceName}";
		}
	}

	public class InstallSummaryResponse : GraphResponseBase, IDataSelector<MobileAppInstallSummary>
	{
		public class bodyType
		{
			[JsonProperty(PropertyName = "@odata.context")]
			public string context { get; set; } = string.Empty;
		}

		public MobileAppInstallSummary body { get; set; }

		/// <summary>
		/// Wraps the single summary in a one-item list on status 200, so it fits the list-based
		/// merge in GetSummary.
		/// </summary>
		public List<MobileAppInstallSummary> GetData()
		{
			List<MobileAppInstallSummary> result = new List<MobileAppInstallSummary>();

			if (status == 200)
			{
				result.Add(body);
			}

			return result;
		}

		public override string ToString()
		{
			return body == null
				? base.ToString()
				: $"Installed Device Count: {body.installedDeviceCount}, Not Applicable Device Count: {body.notApplicableDeviceCount}";
		}
	}

	public class AppCategoriesResponse : GraphResponseBase, IDataSelector<MobileAppCategoryCollection>
	{
		public class bodyType
		{
			[JsonProperty(PropertyName = "@odata.context")]
			public string context { get; set; } = string.Empty;

			[JsonProperty(PropertyName = "id")]
			public string AppId { get; set; } = string.Empty;

			[JsonProperty(PropertyName = "categories")]
			public List<MobileAppCategory> AppCategories { get; } = new List<MobileAppCategory>();
		}

		public bodyType body { get; set; }

		public List<MobileAppCategoryCollection> GetData()
		{
			return (status == 200)
				? new List<MobileAppCategoryCollection> { new MobileAppCategoryCollection { AppId = body.AppId, Items = body.AppCategories } }
				: new List<MobileAppCategoryCollection>();
		}
		public override string ToString()
		{
			// A count of one or zero prints "category", and two or more prints "categories".
			return $"{body.AppCategories.Count} categor{((body.AppCategories.Count < 2) ? "y" : "ies")} for id: {id}";
		}
	}

	public class AppExtendedInfoResponse : GraphResponseBase, IDataSelector<MobileAppExtendedInfo>
	{
		public class bodyType
		{
			[JsonProperty(PropertyName = "@odata.context")]
			public string context { get; set; } = string.Empty;

			[JsonProperty(PropertyName = "id")]
			public string AppId { get; set; } = string.Empty;

			[JsonProperty(PropertyName = "categories")]
			public List<MobileAppCategory> Categories { get; } = new List<MobileAppCategory>();

			[JsonProperty(PropertyName = "installSummary")]
			public MobileAppInstallSummary InstallSummary { get; } = new MobileAppInstallSummary();

			[JsonProperty(PropertyName = "assignments")]
			public List<MobileAppAssignment> Assignments { get; } = new List<MobileAppAssignment>();
		}

		public bodyType body { get; set; }

		public List<MobileAppExtendedInfo> GetData()
		{
			if (status == 200)
			{
				// The install summary object is shared with the body, while categories and
				// assignments are copied into the item's own lists.
				var item = new MobileAppExtendedInfo() { AppId = body.AppId, InstallSummary = body.InstallSummary };
				item.Categories.AddRange(body.Categories);
				item.Assignments.AddRange(body.Assignments);
				return new List<MobileAppExtendedInfo> { item };
			}
			return new List<MobileAppExtendedInfo>();
		}

		public override string ToString()
		{
			return $"Query Id: {this.id} Status: {this.status} App Id: {this.body.AppId} {this.body.Categories.Count}, Categor{(this.body.Categories.Count < 2 ? "y" : "ies")}";
		}
	}
}
