/*
 * An attribute that holds one nullable-context byte, stored in Flag, for classes, methods,
 * interfaces, delegates and structs.
 */
using System;

namespace System.Runtime.CompilerServices;

[AttributeUsage(
    AttributeTargets.Class |
    AttributeTargets.Method |
    AttributeTargets.Interface |
    AttributeTargets.Delegate |
    AttributeTargets.Struct,
    AllowMultiple = false,
    Inherited = false)]
internal sealed partial class NullableContextAttribute : Attribute
{
    public NullableContextAttribute(byte flag)
    {
        Flag = flag;
    }
}
