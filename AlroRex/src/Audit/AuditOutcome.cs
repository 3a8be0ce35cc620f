namespace AlroRex.Audit;

/// <summary>
/// Result of an audited operation, as carried by <see cref="AuditRecord.Outcome"/>.
/// </summary>
public enum AuditOutcome
{
    Success,
    Failure,
    Warning,
    Information,
    Error
}
