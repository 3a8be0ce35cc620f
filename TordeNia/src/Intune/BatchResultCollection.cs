/*
 * Gathers the per-request responses of a batch call and derives success, failure and total counts
 * from their HTTP status codes.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using System.Linq;

namespace TordeNia.Intune
{
	public class BatchResult
	{
		public string id { get; set; }
		public int status { get; set; }
		public Dictionary<string, string> headers { get; set; }
		/// <summary>
		/// Typed dynamic, so member access on the body is resolved only at run time.
		/// </summary>
		public dynamic body { get; set; }
	}

	[JsonObject]
	public class BatchResultCollection
	{
		/// <summary>
		/// Serializes concurrent AddRange calls on the shared list.
		/// </summary>
		private readonly object _lock = new object();

		public BatchResultCollection()
		{
			Responses = new List<BatchResult>();
		}

		[JsonProperty(PropertyName = "responses")]
		public List<BatchResult> Responses { get; }

		/// <summary>
		/// Every 2xx status counts as success, such as the 204 of a deletion.
		/// </summary>
		public int SuccessCount => Responses.Count(r => r.status >= 200 && r.status < 300);

		/// <summary>
		/// For example, three responses with 200, 204 and 429 give SuccessCount 2 and FailedCount
		/// 1.
		/// </summary>
		public int FailedCount => TotalBatch - SuccessCount;

		public int TotalBatch => Responses.Count;

		public void AddRange(IEnumerable<BatchResult> items)
		{
			lock (_lock)
			{
				Responses.AddRange(items);
			}
		}
	}
}
