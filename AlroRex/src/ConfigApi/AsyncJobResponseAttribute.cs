using System;
using System.Runtime.CompilerServices;

namespace AlroRex.ConfigApi
{
    /// <summary>
	/// Marks endpoints that return references to long-running background jobs.
	/// </summary>
	[AttributeUsage(AttributeTargets.Method, Inherited = true, AllowMultiple = false)]
	public sealed class AsyncJobResponseAttribute : Attribute
	{
		/// <summary>
		/// Gets a value indicating whether this 202 response should replace the equivalent 200 response for the same action.
		/// </summary>
		public bool ReplacesSuccessResponse { get; set;  } = true;

		/// <summary>
		/// Gets a value indicating whether response should include a Location header to the job status endpoint.
		/// </summary>
		public bool IncludesLocationHeader { get; set; } = true;

		/// <summary>
		/// A null responseType leaves the body type unspecified for the 202 response.
		/// </summary>
		public AsyncJobResponseAttribute(Type? responseType = null)
		{
			ResponseType = responseType;
		}

		/// <summary>
		/// Gets the concrete response DTO represented by the body of this 202 response.
		/// </summary>
		public Type? ResponseType { get; }

		/// <summary>
		/// Gets the description of the response item.
		/// </summary>
		public string? Description { get; set; }
	}
}
