using System;

namespace AlroRex.ConfigApi.Server
{
    /// <summary>
    /// Marks a hub of the Config API (/VelverenRealtime) as open to authenticated callers only.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
    public sealed class VelverenSignalRAuthorizeAttribute : Attribute
    {
    }
}
