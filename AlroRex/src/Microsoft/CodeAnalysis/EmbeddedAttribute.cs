/*
 * Empty sealed attribute type with no members, so it carries no data.
 */
namespace Microsoft.CodeAnalysis
{
    sealed class EmbeddedAttribute : global::System.Attribute
    {
    }
}
