/*
 * Decodes a batch response whose body is Base64-encoded JSON describing a report table, and turns
 * the table's first row into an install summary. On status 200 the body is deserialized into
 * column schema plus rows, and each count is looked up by column name and type; the summary's id
 * then becomes the app id. Any other status logs the decoded body through ModelsLog.Error when a
 * handler is set, and returns one placeholder entry marked "error".
 */
using System;
using CyraTia;
using System.Collections.Generic;
using System.Text;
using Newtonsoft.Json;

namespace TordeNia.Intune;

public class AppStatusOverviewResponse : GraphResponseBase, IDataSelector<MobileAppExtendedInfo>
{
    public string? body { get; set; }

    public List<MobileAppExtendedInfo> GetData() 
    {
        if (status == 200)
        {
            var mobileAppReportingInfo = new MobileAppExtendedInfo {InstallSummary = GetMobileAppInstallSummary(body)};
            // The app id follows the summary id, so the sentinel ids "no data" and "no enough
            // data" become the AppId too.
            mobileAppReportingInfo.AppId = mobileAppReportingInfo.InstallSummary.id;
            return new List<MobileAppExtendedInfo> {mobileAppReportingInfo};
        }

        var bodyString = Encoding.UTF8.GetString(Convert.FromBase64String(body));
        ModelsLog.Error?.Invoke($@"HTTP_{status}: {bodyString}");
        // InstallSummary = { id = ... } sets id on the summary object that MobileAppExtendedInfo
        // already holds, instead of creating a new one.
        return new List<MobileAppExtendedInfo> { new() { AppId = "error", InstallSummary = { id = "error"}  } };
    }

    public override string ToString()
    {
        return string.Format("Query Id: {0} Status: {1}", id, status);
    }

    private MobileAppInstallSummary GetMobileAppInstallSummary(string encodedBody)
    {
        var jsonBody = Encoding.UTF8.GetString(Convert.FromBase64String(body));
        var data = JsonConvert.DeserializeObject<AppStatusOverviewBody>(jsonBody);
        if (data.TotalRowCount == 0)
            return new MobileAppInstallSummary { id = "no data" };
        return GetMobileAppInstallSummary(data);
    }

    private MobileAppInstallSummary GetMobileAppInstallSummary(AppStatusOverviewBody body)
    {
        if (body.Values.Length == 0 || body.Values[0].Length == 0)
            return new MobileAppInstallSummary { id = "no enough data" };
        // Every field reads from the first row only, and a count whose column is missing or has
        // another type yields -2. For example, a schema of ApplicationId (String) and
        // installedDeviceCount (Int64) with the row ["abc", 5] gives id "abc",
        // installedDeviceCount 5, and -2 for every other count.
        var info = new MobileAppInstallSummary
        {
            id = GetStringValue(body.Schema, "ApplicationId", body.Values),
            failedDeviceCount = GetIntValue(body.Schema, "failedDeviceCount", body.Values),
            pendingInstallDeviceCount = GetIntValue(body.Schema, "pendingInstallDeviceCount", body.Values),
            installedDeviceCount = GetIntValue(body.Schema, "installedDeviceCount", body.Values),
            notInstalledDeviceCount = GetIntValue(body.Schema, "notInstalledDeviceCount", body.Values),
            notApplicableDeviceCount = GetIntValue(body.Schema, "notApplicableDeviceCount", body.Values),
            pendingInstallUserCount = GetIntValue(body.Schema, "pendingInstallUserCount", body.Values),
            installedUserCount = GetIntValue(body.Schema, "installedUserCount", body.Values),
            notInstalledUserCount = GetIntValue(body.Schema, "notInstalledUserCount", body.Values),
            notApplicableUserCount = GetIntValue(body.Schema, "notApplicableUserCount", body.Values)
        };
        return info;
    }

    private string GetStringValue(Schema[] columnDefinition, string columnName, object[][] values)
    {
        try
        {
            // Column name and declared type must both match, ignoring case; a name that matches
            // but has another type counts as missing.
            var idx = Array.FindIndex(columnDefinition,
                c => string.Compare(c.Column, columnName, ignoreCase: true) == 0
                     && string.Compare(c.PropertyType, "string", ignoreCase: true) == 0);
            return idx == -1 ? string.Empty : values[0][idx].ToString();
        }
        catch
        {
            return string.Empty;
        }
    }

    private int GetIntValue(Schema[] columnDefinition, string columnName, object[][] values)
    {
        try
        {
            var idx = Array.FindIndex(columnDefinition,
                c => string.Compare(c.Column, columnName, ignoreCase: true) == 0
                && string.Compare(c.PropertyType, "int64", ignoreCase: true) == 0);
            // Cells arrive from Newtonsoft as boxed values, so they are turned to text and parsed.
            // A value beyond int range, a null cell or a short row falls into the catch and yields
            // -1.
            return idx == -1 ? -2 : int.Parse(values[0][idx].ToString());
        }
        catch
        {
            return -1;
        }
    }

    private class AppStatusOverviewBody
    {
        public int TotalRowCount { get; set; }
        public Schema[] Schema { get; set; }
        public object[][] Values { get; set; }
        public string SessionId { get; set; }
    }

    private class Schema
    {
        public string Column { get; set; }
        public string PropertyType { get; set; }
    }
}
