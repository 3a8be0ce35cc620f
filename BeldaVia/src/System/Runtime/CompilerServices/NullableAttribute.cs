/*
 * An attribute that carries nullable-annotation flags as a byte array for classes, properties,
 * fields, events, parameters, return values and generic parameters.
 */
using System;

namespace System.Runtime.CompilerServices;

[AttributeUsage(
    AttributeTargets.Class |
    AttributeTargets.Property |
    AttributeTargets.Field |
    AttributeTargets.Event |
    AttributeTargets.Parameter |
    AttributeTargets.ReturnValue |
    AttributeTargets.GenericParameter,
    AllowMultiple = false,
    Inherited = false)]
internal sealed partial class NullableAttribute : Attribute
{
    /// <summary>
    /// A single flag is wrapped in a one-element array, so both constructors leave NullableFlags as
    /// an array.
    /// </summary>
    public NullableAttribute(byte nullableFlag)
    {
        NullableFlags = [nullableFlag];
    }
    public NullableAttribute(byte[] nullableFlags)
    {
        NullableFlags = nullableFlags;
    }
}
