using System;
using System.Collections.Generic;

using Microsoft.Extensions.Logging;

namespace AlroRex.Audit;

/// <summary>
/// A tamper-resistant audit trail entry for an administrative or security-relevant operation.
/// </summary>
/// <remarks>
/// <para>
/// Unlike <c>VelverenLogger</c>, which writes to the log
/// <b>file</b> that any local administrator can truncate to erase evidence of an attack, every
/// <see cref="AuditRecord"/> is submitted to <see cref="IAuditService"/> for persistence to the
/// Windows Event Log — a log subsystem that requires service- or admin-level access to modify.
/// </para>
/// <para>
/// Construct with the required <c>action</c>, <c>actor</c> and <c>eventId</c> parameters and pass
/// property-level changes through the <c>changes</c> parameter:
/// <code>
/// var record = new AuditRecord(
///     action: "ConfigSaved",
///     actor:  AuditRecord.SystemActor,
///     eventId: eventId,
///     changes: changes);
/// auditService.Record(record);
/// </code>
/// </para>
/// <para>
/// This record is immutable once created.
/// It does not validate field ranges or enforce
/// sanitization rules.
/// </para>
/// <para>
/// <see cref="CorrelationId"/> and <see cref="Details"/> are optional
/// supplementary context fields for callers to populate when
/// the surrounding audit event requires richer context. <see cref="TimestampUtc"/> is set on creation.
/// </para>
/// </remarks>
public sealed class AuditRecord
{
    /// <summary>
    /// The actor value used when an operation is attributed to the system rather than an end user.
    /// </summary>
    public const string SystemActor = "SYSTEM";

    /// <summary>
    /// Initializes a new <see cref="AuditRecord"/>.
    /// </summary>
    /// <param name="action">
    /// Technical identifier of the action (e.g. <c>"ConfigSaved"</c>, <c>"UserCreated"</c>,
    /// <c>"LoginFailed"</c>).
    /// </param>
    /// <param name="actor">
    /// The identity performing the action.
    /// Pass <see cref="SystemActor"/> when the operation
    /// is system-initiated and there is no end user to attribute it to; a blank value is
    /// replaced with <see cref="SystemActor"/>.
    /// </param>
    /// <param name="eventId">
    /// Numeric identifier for this audit event type.
    /// </param>
    /// <param name="outcome">
    /// Success or failure result of the operation.
    /// Defaults to
    /// <see cref="AuditOutcome.Success"/>.
    /// </param>
    /// <param name="targetType">
    /// Category of object the action was performed on
    /// (e.g. <c>"Config"</c>, <c>"IntuneApp"</c>, <c>"SccmApp"</c>, <c>"User"</c>,
    /// <c>"System"</c>).
    /// </param>
    /// <param name="targetId">Identifier of the specific object (e.g. application id/name, username).</param>
    /// <param name="correlationId">
    /// Optional trace identifier
    /// linking related operations together across components.
    /// Generate
    /// with <see cref="AuditCorrelation.NewId"/>.
    /// </param>
    /// <param name="details">Optional human-readable supplementary detail about the operation.</param>
    /// <param name="changes">The list of attribute changes made during the operation.</param>
    public AuditRecord(
        string action,
        string actor,
        EventId eventId,
        AuditOutcome outcome = AuditOutcome.Success,
        string? targetType = null,
        string? targetId = null,
        string? correlationId = null,
        string? details = null,
        IReadOnlyList<AuditChange>? changes = null)
    {
        // Action is kept as given, even null or blank; only Actor gets a fallback.
        Action = action;
        // Blank or whitespace actors become SYSTEM, so Actor is never empty.
        Actor = string.IsNullOrWhiteSpace(actor) ? SystemActor : actor;
        EventId = eventId;
        Outcome = outcome;
        TargetType = targetType;
        TargetId = targetId;
        CorrelationId = correlationId;
        Details = details;
        // A null list becomes an empty array, so readers can iterate Changes without a null check.
        Changes = changes ?? Array.Empty<AuditChange>();
        // Taken at construction, not when the record is written, so a delayed Record call still
        // reports when the record was built.
        TimestampUtc = DateTime.UtcNow;
    }

    /// <summary>Gets the action performed.</summary>
    public string Action { get; }

    /// <summary>Gets the actor that performed the action.</summary>
    public string Actor { get; }

    /// <summary>Gets the UTC date and time the record was created.</summary>
    public DateTime TimestampUtc { get; }

    /// <summary>Gets the identifier for this audit event type.</summary>
    public EventId EventId { get; }

    /// <summary>Gets the outcome of the operation.</summary>
    public AuditOutcome Outcome { get; }

    /// <summary>Gets the type of object the action was performed on.</summary>
    public string? TargetType { get; }

    /// <summary>Gets the identifier of the specific object affected.</summary>
    public string? TargetId { get; }

    /// <summary>Gets the trace identifier linking related operations together.</summary>
    public string? CorrelationId { get; }

    /// <summary>Gets the supplementary detail about the operation.</summary>
    public string? Details { get; }

    /// <summary>Gets the list of attribute changes made during the operation.</summary>
    public IReadOnlyList<AuditChange> Changes { get; }
}
