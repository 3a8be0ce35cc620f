using System;

namespace System.Runtime.CompilerServices
{
    /// <summary>
    /// Records the nullability flags of the target.
    /// </summary>
    [AttributeUsage(
        AttributeTargets.Property | AttributeTargets.Event | AttributeTargets.Field | AttributeTargets.Parameter |
        AttributeTargets.ReturnValue | AttributeTargets.GenericParameter | AttributeTargets.Class,
        AllowMultiple = false, Inherited = false)]
    internal sealed partial class NullableAttribute : Attribute
    {
        /// <summary>
        /// Constructs a new <see cref="NullableAttribute" /> instance.
        /// </summary>
        /// <param name="a">The nullability flag of the target.</param>
        public NullableAttribute(byte a) =>
            NullableFlags = new[] { a };
        /// <summary>
        /// Constructs a new <see cref="NullableAttribute" /> instance.
        /// </summary>
        /// <param name="a">The nullability flags of the target.</param>
        public NullableAttribute(byte[] a) =>
            NullableFlags = a;
    }
}
