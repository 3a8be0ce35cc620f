/*
 * Splits a flat list of method and URL pairs, or of method, URL and body triples, into consecutive
 * batches of at most twenty, keeping input order.
 */
using System;
using System.Collections.Generic;

namespace TordeNia.Intune;
public class GraphBatchCollection
{
    public static List<GraphBatch> Create(List<Tuple<string, string>> methodUrlTuples)
    {
        var result = new List<GraphBatch>();

        for (var i = 0; i < methodUrlTuples.Count; i += GraphBatch.MAX_REQUEST_COUNT)
        {
            var batch = new GraphBatch();
            // Each step takes up to twenty items: 45 tuples give ranges starting at 0, 20 and 40
            // holding 20, 20 and 5 items, and an empty list gives no batches. Ids restart at 1 in
            // every batch.
            var range = methodUrlTuples.GetRange(i,
                Math.Min(GraphBatch.MAX_REQUEST_COUNT, methodUrlTuples.Count - i));
            foreach (var tuple in range) batch.AddRequest(tuple.Item1, tuple.Item2);
            result.Add(batch);
        }

        return result;
    }

    public static List<GraphBatch> Create(List<Tuple<string, string, string>> methodUrlBodyTuples)
    {
        var result = new List<GraphBatch>();

        for (var i = 0; i < methodUrlBodyTuples.Count; i += GraphBatch.MAX_REQUEST_COUNT)
        {
            var batch = new GraphBatch();
            var range = methodUrlBodyTuples.GetRange(i,
                Math.Min(GraphBatch.MAX_REQUEST_COUNT, methodUrlBodyTuples.Count - i));
            foreach (var tuple in range) batch.AddRequest(tuple.Item1, tuple.Item2, tuple.Item3);
            result.Add(batch);
        }

        return result;
    }
}
