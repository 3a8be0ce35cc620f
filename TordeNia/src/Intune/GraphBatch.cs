/*
 * Collects the requests of one Graph JSON batch, numbering them from 1 in the order they are added
 * and refusing more than twenty.
 */
using System;
using System.Collections.Generic;

namespace TordeNia.Intune;
public class GraphBatch
{
    // Max batch size 20
    public const int MAX_REQUEST_COUNT = 20;

    /// <summary>
    /// This is the next id to hand out and also the count used for the limit; the 21st call finds
    /// it at 21 and throws before adding anything.
    /// </summary>
    private int _requestId = 1;

    public List<GraphBatchRequest> requests { get; set; } = new();

    public void AddRequest(string method, string url)
    {
        if (_requestId > MAX_REQUEST_COUNT)
            throw new ArgumentOutOfRangeException("_requestId",
                $"Too many requests in this GraphBatch. A GraphBatch cannot contains more than {MAX_REQUEST_COUNT} requests.");
        requests.Add(new GraphBatchRequest(_requestId++, method, url));
    }

    public void AddRequest(string method, string url, string body)
    {
        if (_requestId > MAX_REQUEST_COUNT)
            throw new ArgumentOutOfRangeException("_requestId",
                $"Too many requests in this GraphBatch. A GraphBatch cannot contains more than {MAX_REQUEST_COUNT} requests.");
        requests.Add(new GraphBatchRequest(_requestId++, method, url, body));
    }
}
