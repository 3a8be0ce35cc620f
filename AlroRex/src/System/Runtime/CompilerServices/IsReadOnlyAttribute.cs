/*
 * Empty sealed attribute in the compiler-services namespace; it holds no data.
 */
namespace System.Runtime.CompilerServices
{
    sealed class IsReadOnlyAttribute : Attribute
    {
    }
}
