using System;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Marks an action or controller whose write requests a read-only UI session may still send
    /// (see <see cref="ReadOnlyUiSessionAuthorizationFilter"/>).
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, Inherited = true, AllowMultiple = false)]
    public sealed class AllowReadOnlyUiSessionAttribute : Attribute
    {
    }
}
