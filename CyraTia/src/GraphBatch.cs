/*
 * Groups up to MAX_REQUEST_COUNT method/URL pairs into one batch, whose requests get ids 1, 2, 3
 * and so on in the order they are added.
 */
using System;
using System.Collections.Generic;

namespace CyraTia
{
	public class GraphBatch
	{
		public const int MAX_REQUEST_COUNT = 20;

		public void AddRequest(string method, string url)
		{
			// The counter holds the next id, so the 20th call sees 20 and passes, and the 21st
			// sees 21 and throws, capping the list at 20.
			if (this._requestId > MAX_REQUEST_COUNT)
			{
				throw new ArgumentOutOfRangeException(nameof(this._requestId), $"Too many requests in this GraphBatch. A GraphBatch cannot contains more than {MAX_REQUEST_COUNT} requests.");
			}

			this.requests.Add(new GraphBatchRequest(this._requestId++, method, url));
		}

		private int _requestId = 1;

		public List<GraphBatchRequest> requests { get; set; } = new List<GraphBatchRequest>();
	}

	public class GraphBatchRequest
	{
		public GraphBatchRequest()
		{
		}

		public GraphBatchRequest(int id, string method, string url)
		{
			this.id = id;
			this.method = method;
			this.url = url;
		}

		public int id { get; set; } = 1;
		public string method { get; set; } = string.Empty;
		public string url { get; set; } = string.Empty;
	}
}
