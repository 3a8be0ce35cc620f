namespace AlroRex.Audit;

/// <summary>
/// Records tamper-resistant audit trail entries for administrative and security-relevant
/// operations.
/// </summary>
/// <remarks>
/// <para>
/// Register as a singleton in the DI container (e.g. <c>.AddSingleton<see cref="IAuditService"/>(...)</c>)
/// so any component can stamp an audit record without taking a logger dependency.
/// <see cref="Record"/> runs synchronously on the calling thread; implementations must be fast and
/// must not throw — an audit failure must never disrupt the business operation being audited.
/// </para>
/// </remarks>
public interface IAuditService
{
    /// <summary>Records a single audit entry and returns immediately.</summary>
    /// <param name="record">The audit record to persist. Must not be <c>null</c>.</param>
    void Record(AuditRecord record);
}
