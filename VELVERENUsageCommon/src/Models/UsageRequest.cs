using System.Text.Json.Serialization;

namespace VELVEREN.Usage.Common.Models;

/// <summary>
/// Generic envelope for a usage report.
///
/// T is the consumer-defined data shape.
/// </summary>
[System.Obsolete("Use velveren.usage.common.UsageReport<T>. Retained for backward compatibility.")]
public record UsageRequest<T>
{
    /// <summary>
    /// Pseudonymous ID of the reporting party.
    /// </summary>
    [JsonPropertyName("pid")] public int Pid { get; init; } = 0;

    /// <summary>
    /// The short keys are the serialized names. Changing one changes the JSON shape, while the C#
    /// property names can be renamed freely.
    /// </summary>
    [JsonPropertyName("v")] public string Version { get; init; } = string.Empty;
    [JsonPropertyName("ts")] public string Timestamp { get; init; } = string.Empty;
    [JsonPropertyName("cid")] public string CallerID { get; init; } = string.Empty;

    /// <summary>
    /// Stays null when the payload is absent from the JSON.
    /// </summary>
    [JsonPropertyName("data")] public T? Data { get; init; } = default;
};
