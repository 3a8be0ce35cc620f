using System;

namespace Microsoft.CodeAnalysis
{
    /// <summary>
    ///     Indicates that a declaration (type, field, method, property) has been duplicated into the containing
    ///     assembly, rather than being referenced from its original defining assembly.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Enum | AttributeTargets.Constructor | AttributeTargets.Method | AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Event | AttributeTargets.Interface | AttributeTargets.Delegate)]
    internal sealed class EmbeddedAttribute : Attribute
    {
    }
}
