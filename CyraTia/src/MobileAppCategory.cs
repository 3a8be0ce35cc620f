/*
 * Models an app category, and a list of categories tied to one app id, with lookups by id, by name
 * or by both. Every lookup scans the list in order, compares ignoring case and returns on the
 * first match; a null list gives false or null. IsUpdateClassification flags names from a fixed
 * set of update-type categories.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace CyraTia
{
	public class MobileAppCategory
	{
		public MobileAppCategory()
		{
			this.odatatype = "#microsoft.graph.mobileAppCategory";
		}

		[JsonProperty(PropertyName = "@odata.type")]
		public string odatatype { get; set; }

		public string id { get; set; }

		public bool IsUpdateClassification
		{
			get
			{
				// This match is exact and case-sensitive, so "updates" gives false; a null name
				// falls through to default and also gives false.
				switch (this.displayName)
				{
					case "Updates":
					case "Security Updates":
					case "Critical Updates":
					case "Drivers":
					case "Feature Packs":
					case "Service Packs":
					case "Tools":
					case "Update Rollups":
					case "Hotfixes":
						return true;

					default:
						break;
				}

				return false;
			}
		}

		public string displayName { get; set; }

		public string lastModifiedDateTime { get; set; }

		public override string ToString()
		{
			return this.displayName;
		}
	}

	public class MobileAppCategoryCollection
	{
		public MobileAppCategoryCollection()
		{
			Items = new List<MobileAppCategory>();
		}

		[JsonProperty("@odata.context")]
		public string Context { get; set; } = "https://graph.microsoft.com/beta/$metadata#deviceAppManagement/mobileAppCategories";

		[JsonProperty("value")]
		public List<MobileAppCategory> Items { get; set; }

		public string AppId { get; set; } = string.Empty;

		public override string ToString()
		{
			return $"{Items.Count} categor{((Items.Count < 2) ? "y" : "ies")} for AppId: {AppId}";
		}

		public bool Contains(MobileAppCategory category)
		{
			if (Items != null && category != null)
			{
				foreach (var entry in this.Items)
				{
					// Both id and name must match ignoring case, and string.Compare treats two
					// nulls as equal, so entries with a null id on both sides still count as
					// matching.
					if (string.Compare(category.id, entry.id, true) == 0 && string.Compare(category.displayName, entry.displayName, true) == 0)
					{
						return true;
					}
				}
			}

			return false;
		}

		public bool ContainsID(string categoryID)
		{
			// A null, empty or blank argument returns false without scanning the list.
			if (Items != null && !string.IsNullOrWhiteSpace(categoryID))
			{
				foreach (var entry in this.Items)
				{
					if (string.Compare(categoryID, entry.id, true) == 0)
					{
						return true;
					}
				}
			}

			return false;
		}

		public bool ContainsName(string categoryName)
		{
			if (Items != null && !string.IsNullOrWhiteSpace(categoryName))
			{
				foreach (var entry in this.Items)
				{
					if (string.Compare(categoryName, entry.displayName, true) == 0)
					{
						return true;
					}
				}
			}

			return false;
		}

		public MobileAppCategory GetCategoryByName(string categoryName)
		{
			if (Items != null)
			{
				foreach (var entry in this.Items)
				{
					// Unlike ContainsName, there is no guard on the argument, so a null name
					// matches the first entry whose displayName is null.
					if (string.Compare(categoryName, entry.displayName, true) == 0)
					{
						return entry;
					}
				}
			}
			return null;
		}

		public MobileAppCategory GetCategoryById(string categoryId)
		{
			if (Items != null)
			{
				foreach (var entry in this.Items)
				{
					if (string.Compare(categoryId, entry.id, true) == 0)
					{
						return entry;
					}
				}
			}

			return null;
		}
	}
}
