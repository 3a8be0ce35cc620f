/*
 * Maps one Graph batch response carrying an app's categories, turning a 200 status into a single
 * collection pairing the app id with its categories and any other status into an empty list.
 */
using System.Collections.Generic;
using CyraTia;
using Newtonsoft.Json;

namespace TordeNia.Intune;
public class AppCategoriesResponse : GraphResponseBase, IDataSelector<MobileAppCategoryCollection>
{
    public bodyType? body { get; set; }

    public List<MobileAppCategoryCollection> GetData()
    {
        if (status == 200)
            return new List<MobileAppCategoryCollection>
                { new() { AppId = body.AppId, Items = body.AppCategories } };
        return new List<MobileAppCategoryCollection>();
    }

    public override string ToString()
    {
        // A count below two picks the singular, so 1 gives "1 category" and 3 gives "3
        // categories".
        return $"{body.AppCategories.Count} categor{(body.AppCategories.Count < 2 ? "y" : "ies")} for id: {id}";
    }

    public class bodyType
    {
        [JsonProperty(PropertyName = "@odata.context")]
        public string context { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "id")]
        public string AppId { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "categories")]
        public List<MobileAppCategory> AppCategories { get; } = new();
    }
}
