/*
 * Wraps a batch response whose body is already an install summary, returning it as a one-item list
 * on status 200 and as an empty list otherwise.
 */
using System.Collections.Generic;
using CyraTia;

namespace TordeNia.Intune;
public class InstallSummaryResponse : GraphResponseBase, IDataSelector<MobileAppInstallSummary>
{
    public MobileAppInstallSummary? body { get; set; }

    public List<MobileAppInstallSummary> GetData()
    {
        var result = new List<MobileAppInstallSummary>();

        if (status == 200)
            result.Add(body);

        return result;
    }

    public override string ToString()
    {
        // Uses the base description when no body arrived.
        return body == null
            ? base.ToString()
            : $"Installed Device Count: {body.installedDeviceCount}, Not Applicable Device Count: {body.notApplicableDeviceCount}";
    }
}
