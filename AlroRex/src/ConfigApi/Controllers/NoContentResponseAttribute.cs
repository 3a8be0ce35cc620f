using System;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Documents a successful 204 No Content response when no JSON body is returned.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, Inherited = true, AllowMultiple = false)]
    public sealed class NoContentResponseAttribute : Attribute
    {
        /// <summary>
        /// Optional text that describes the 204 response.
        /// </summary>
        public string Description { get; set; }
    }
}
