namespace System.Runtime.CompilerServices
{
    #pragma warning disable CS0436 // Type conflicts with imported type

    /// <summary>
    /// Carries per-type nullability flags for compilers targeting frameworks that do not define
    /// this attribute.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class |
        AttributeTargets.Property |
        AttributeTargets.Field |
        AttributeTargets.Event |
        AttributeTargets.Parameter |
        AttributeTargets.ReturnValue |
        AttributeTargets.GenericParameter,
        AllowMultiple = false,
        Inherited = false)]
    internal sealed class NullableAttribute : Attribute
    {
        /// <summary>
        /// One byte per type component in the declaration, in order.
        /// </summary>
        public readonly byte[] NullableFlags;

        /// <summary>
        /// Initializes the attribute with a single non-default value.
        /// </summary>
        /// <param name="i"></param>
        public NullableAttribute(byte i)
        {
            // A single flag applies to the whole type, including nested type arguments.
            NullableFlags = new byte[] { i };
        }

        /// <summary>
        /// Initilizes the attribute with a collection of values.
        /// </summary>
        /// <param name="i"></param>
        public NullableAttribute(byte[] i)
        {
            NullableFlags = i;
        }
    }

    /// <summary>
    /// Sets the default nullability for members inside the marked scope, so each member need not
    /// carry its own NullableAttribute.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Method | AttributeTargets.Interface | AttributeTargets.Delegate, AllowMultiple = false, Inherited = false)]
    internal sealed class NullableContextAttribute : Attribute
    {
        public readonly byte Flag;

        /// <summary>
        /// Initializes the attribute with the specified value.
        /// </summary>
        /// <param name="i"></param>
        public NullableContextAttribute(byte i)
        {
            Flag = i;
        }
    }

    #pragma warning restore CS0436 // Type conflicts with imported type
}
