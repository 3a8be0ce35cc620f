using System;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Documents a successful async enqueue response that does not return JSON, for example 202 Accepted with a job status URI header.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, Inherited = true, AllowMultiple = false)]
    public sealed class AsyncJobResponseAttribute : Attribute
    {
        /// <summary>
        /// responseType is null when no body type is documented.
        /// </summary>
        public AsyncJobResponseAttribute(Type responseType = null)
        {
            ResponseType = responseType;
        }

        public Type ResponseType { get; }

        public string Description { get; set; }

        /// <summary>
        /// By default this response takes the place of the documented success response.
        /// </summary>
        public bool ReplacesSuccessResponse { get; set; } = true;

        /// <summary>
        /// By default a Location header is documented with the response.
        /// </summary>
        public bool IncludesLocationHeader { get; set; } = true;
    }
}
