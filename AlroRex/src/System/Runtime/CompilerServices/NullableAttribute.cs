/*
 * Attribute holding an array of nullability flag bytes for a type, member, parameter, return value
 * or generic parameter, with at most one per target.
 */
using System;
using System.Runtime.CompilerServices;

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Event | AttributeTargets.Parameter | AttributeTargets.ReturnValue | AttributeTargets.GenericParameter, AllowMultiple = false, Inherited = false)]
    sealed class NullableAttribute : Attribute
    {
        public readonly byte[] NullableFlags;

        public NullableAttribute(byte flag)
        {
            // The single-flag form is wrapped in a one-element array, so readers always get an
            // array.
            this.NullableFlags = new byte[] { flag };
        }
        public NullableAttribute(byte[] flags)
        {
            // The passed array reference is stored as is.
            this.NullableFlags = flags;
        }
    }
}
