using System;
using System.Runtime.CompilerServices;

namespace AlroRex.ConfigApi
{
    /// <summary>
	/// Marks actions which are documented to return HTTP 204 with an empty response body even when the original contract named another success type.
	/// </summary>
	[AttributeUsage(AttributeTargets.Method, Inherited = true, AllowMultiple = false)]
	public sealed class NoContentResponseAttribute : Attribute
	{
		/// <summary>
		/// Gets the description of the response item.
		/// </summary>
		public string? Description { get; set; }
	}
}
