/*
 * Reports UI opened and closed events with one request type, and single feature uses by key and
 * correlation id.
 */
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface IUiUsageClient
{
    Task<bool> ReportOpenedAsync(AlroRex.ConfigApi.DTOs.UiUsageOpenedRequest request);
    Task<bool> ReportClosedAsync(AlroRex.ConfigApi.DTOs.UiUsageOpenedRequest request);
    Task<bool> ReportFeatureUsedAsync(string featureKey, string correlationId);
}
