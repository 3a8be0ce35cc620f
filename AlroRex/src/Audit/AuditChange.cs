namespace AlroRex.Audit;

/// <summary>
/// Represents a single property change within an audited operation.
/// </summary>
/// <remarks>
/// <para>
/// Create one instance per changed property by capturing the value before and after it is
/// reassigned, then pass the collected list to <see cref="AuditRecord.Changes"/>.
/// </para>
/// <para>
/// SECURITY: always set <see cref="IsSecret"/> to <c>true</c> for sensitive properties (passwords,
/// tokens, certificates). When <c>true</c> the old and new values are redacted in
/// <see cref="ToString"/>, which is what reaches the Windows Event Log.
/// </para>
/// </remarks>
public sealed class AuditChange
{
    /// <summary>
    /// Both old and new values are replaced by this same marker, so a redacted line never reveals
    /// whether the value actually changed.
    /// </summary>
    private const string RedactedValue = "[secret redacted]";

    /// <summary>
    /// Values are stored as given with no null check; ToString prints a null value as an empty
    /// string unless IsSecret hides it.
    /// </summary>
    public AuditChange(string name, string oldValue, string newValue, bool isSecret = false)
    {
        Name = name;
        OldValue = oldValue;
        NewValue = newValue;
        IsSecret = isSecret;
    }

    /// <summary>Gets the property name that was changed.</summary>
    public string Name { get; }

    /// <summary>
    /// Gets the value before the change.
    /// Shown as <c>[secret redacted]</c> in <see cref="ToString"/> when
    /// <see cref="IsSecret"/> is <c>true</c>.
    /// </summary>
    public string OldValue { get; }

    /// <summary>
    /// Gets the value after the change.
    /// Shown as <c>[secret redacted]</c> in <see cref="ToString"/> when
    /// <see cref="IsSecret"/> is <c>true</c>.
    /// </summary>
    public string NewValue { get; }

    /// <summary>
    /// Gets a value indicating whether this change contains sensitive data that must be redacted
    /// in audit output. SECURITY-CRITICAL — always <c>true</c> for passwords, tokens, and certificates.
    /// </summary>
    public bool IsSecret { get; }

    /// <summary>Returns a human-readable summary of the attribute change.</summary>
    public override string ToString() => IsSecret
        ? $"{Name}: {RedactedValue} -> {RedactedValue}"
        : $"{Name}: {OldValue} -> {NewValue}";
}
