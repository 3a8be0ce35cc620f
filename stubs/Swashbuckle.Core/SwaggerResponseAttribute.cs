// Stand-in written for this project for Swashbuckle's SwaggerResponseAttribute (namespace
// Swashbuckle.Swagger.Annotations); not the vendor's code. It only documents an action's responses.
using System;
using System.Net;

namespace Swashbuckle.Swagger.Annotations
{
    [AttributeUsage(AttributeTargets.Method | AttributeTargets.Class, AllowMultiple = true)]
    public class SwaggerResponseAttribute : Attribute
    {
        public SwaggerResponseAttribute(HttpStatusCode statusCode, string description = null)
        {
            StatusCode = (int)statusCode;
            Description = description;
        }

        public int StatusCode { get; }

        public string Description { get; }
    }
}
