/*
 * Records UI opens and feature use by correlation ID and applies them to a PublisherUsage payload.
 */
using static PelbeFen.Enums;
using TordeNia.Telemetry;

namespace AlroRex.Services.Interfaces;

public interface IUiUsageTelemetryService
{
    void RecordUiOpened(string correlationId);

    void RecordFeatureUsed(string featureKey, string correlationId);

    void ApplyTo(PublisherUsage payload);
}
