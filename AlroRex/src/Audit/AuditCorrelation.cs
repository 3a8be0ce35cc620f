using System;
using System.Threading;

namespace AlroRex.Audit;

/// <summary>
/// Provides correlation IDs that group related operations for audit trail tracing.
/// </summary>
/// <remarks>
/// <para>
/// <b>Pattern</b>: call <see cref="NewId"/> or <see cref="Set"/> at the start of a user-visible
/// operation and pass the ID to <see cref="AuditRecord.CorrelationId"/>; the ambient value in
/// <see cref="Current"/> flows to every downstream asynchronous operation in that logical flow.
/// </para>
/// <para>
/// Use <see cref="BeginScope"/> when you already have an ID from an incoming HTTP request header
/// or a task step that must carry the caller's ID; disposing the scope restores the previous ID.
/// </para>
/// </remarks>
public static class AuditCorrelation
{
    /// <summary>Name of the HTTP request header used to thread correlation IDs automatically.</summary>
    public const string HeaderName = "X-VELVEREN-Correlation-Id";

    /// <summary>
    /// AsyncLocal makes a value set inside an async method visible to awaits and tasks started
    /// after it, but changes made inside a child flow do not leak back to the caller.
    /// </summary>
    private static readonly AsyncLocal<string?> _current = new();

    /// <summary>Gets the correlation ID of the current logical flow, or <c>null</c> when none is set.</summary>
    public static string? Current => _current.Value;

    /// <summary>Generates a new unique correlation ID (GUID in lower-case hyphenated form).</summary>
    /// <returns>A new correlation ID string.</returns>
    public static string NewId() => Guid.NewGuid().ToString();

    /// <summary>Sets the correlation ID of the current logical flow, generating one when none is given.</summary>
    /// <param name="correlationId">The correlation ID to use.</param>
    /// <returns>The correlation ID that was set.</returns>
    public static string Set(string? correlationId)
    {
        // A null, empty or whitespace id is replaced by a fresh GUID, so Set always returns a
        // usable id.
        var id = string.IsNullOrWhiteSpace(correlationId) ? NewId() : correlationId!;
        _current.Value = id;
        return id;
    }

    /// <summary>Clears the correlation ID of the current logical flow.</summary>
    public static void Clear() => _current.Value = null;

    /// <summary>Sets a correlation ID until the returned scope is disposed.</summary>
    /// <param name="correlationId">The correlation ID to use; a new one is generated when omitted.</param>
    /// <returns>A scope that restores the previous correlation ID when disposed.</returns>
    public static Scope BeginScope(string? correlationId = null)
    {
        // Capture the prior value before Set overwrites it, otherwise Dispose could not restore an
        // outer scope's id.
        var previous = _current.Value;
        var id = Set(correlationId);
        return new Scope(id, previous);
    }

    /// <summary>Restores the previous correlation ID when disposed.</summary>
    public readonly struct Scope : IDisposable
    {
        private readonly string? _previous;

        internal Scope(string correlationId, string? previous)
        {
            CorrelationId = correlationId;
            _previous = previous;
        }

        /// <summary>Gets the correlation ID active in this scope.</summary>
        public string CorrelationId { get; }

        /// <summary>
        /// Restores whatever was current when the scope began, including null; nested scopes must
        /// be disposed innermost first or an outer id is restored too early.
        /// </summary>
        public void Dispose() => _current.Value = _previous;
    }
}
