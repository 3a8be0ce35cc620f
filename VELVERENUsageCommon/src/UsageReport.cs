using System;

namespace velveren.usage.common;

/// <summary>
/// One usage record as sent to the usage service, carrying the caller's data.
/// </summary>
public sealed record UsageReport<T>
{
  /// <summary>Product ID, sent on the wire as "pid".</summary>
  [System.Text.Json.Serialization.JsonPropertyName("pid")]
  public int ProductId { get; init; }

  /// <summary>Version, sent on the wire as "v".</summary>
  [System.Text.Json.Serialization.JsonPropertyName("v")]
  public string Version { get; init; } = string.Empty;

  /// <summary>Timestamp, sent on the wire as "ts".</summary>
  [System.Text.Json.Serialization.JsonPropertyName("ts")]
  public string Timestamp { get; init; } = string.Empty;

  /// <summary>Caller id, sent on the wire as "cid".</summary>
  [System.Text.Json.Serialization.JsonPropertyName("cid")]
  public string CallerId { get; init; } = string.Empty;

  /// <summary>The caller's own data, sent on the wire as "data".</summary>
  [System.Text.Json.Serialization.JsonPropertyName("data")]
  public T Data { get; init; }
}
