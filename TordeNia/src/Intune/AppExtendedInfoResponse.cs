/*
 * Maps a Graph batch response holding an app's id, categories, install summary and assignments
 * into one MobileAppExtendedInfo on status 200, or into an empty list otherwise. ToString gives a
 * one-line summary of query id, status, app id and category count.
 */
using System.Collections.Generic;
using CyraTia;
using Newtonsoft.Json;

namespace TordeNia.Intune;
public class AppExtendedInfoResponse : GraphResponseBase, IDataSelector<MobileAppExtendedInfo>
{
    public bodyType? body { get; set; }

    public List<MobileAppExtendedInfo> GetData()
    {
        if (status == 200)
        {
            var mobileAppReportingInfo = new MobileAppExtendedInfo {AppId = body.AppId, InstallSummary = body.InstallSummary};

            // Categories and assignments are copied into the result's own lists rather than shared
            // with the deserialized body.
            mobileAppReportingInfo.Categories.AddRange(body.Categories);
            mobileAppReportingInfo.Assignments.AddRange(body.Assignments);
            return new List<MobileAppExtendedInfo> { mobileAppReportingInfo };
        }
        return new List<MobileAppExtendedInfo>();
    }

    public override string ToString()
    {
        return string.Format("Query Id: {0} Status: {1} App Id: {2} {3}, Categor{4}", new object[]
        {
            id, 
            status,
            body.AppId,
            body.Categories.Count,
            body.Categories.Count < 2 ? "y" : "ies"
        });
    }

    public class bodyType
    {
        [JsonProperty(PropertyName = "@odata.context")]
        public string context { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "id")]
        public string AppId { get; set; } = string.Empty;

        [JsonProperty(PropertyName = "categories")]
        public List<MobileAppCategory> Categories { get; } = new();

        [JsonProperty(PropertyName = "installSummary")]
        public MobileAppInstallSummary InstallSummary { get; } = new();

        [JsonProperty(PropertyName = "assignments")]
        public List<MobileAppAssignment> Assignments { get; } = new();
    }
}
