using System;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Provides the WebUI-facing metadata for a VelverenRole enum value.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, Inherited = false, AllowMultiple = false)]
    public sealed class VelverenRoleInfoAttribute : Attribute
    {
        /// <summary>
        /// Applies only to enum fields and is not inherited. Both texts are shown in the WebUI as
        /// given.
        /// </summary>
        public VelverenRoleInfoAttribute(string friendlyName, string description)
        {
            FriendlyName = friendlyName;
            Description = description;
        }

        public string FriendlyName { get; }

        public string Description { get; }
    }
}
