/*
 * Splits a list of method/URL pairs into consecutive GraphBatch objects of at most
 * MAX_REQUEST_COUNT requests each, keeping their order.
 */
using System;
using System.Collections.Generic;

namespace CyraTia
{
	public class GraphBatchCollection
	{
		public static List<GraphBatch> Create(List<Tuple<string, string>> methodUrlTuples)
		{
			var collection = new List<GraphBatch>();

			// With 45 pairs, i takes 0, 20 and 40, giving batches of 20, 20 and 5 whose ids each
			// restart at 1; an empty list gives no batches.
			for (int i = 0; i < methodUrlTuples.Count; i = i + GraphBatch.MAX_REQUEST_COUNT)
			{
				var batch = new GraphBatch();

				foreach (var tuple in methodUrlTuples.GetRange(i, Math.Min(GraphBatch.MAX_REQUEST_COUNT, methodUrlTuples.Count - i)))
				{
					batch.AddRequest(tuple.Item1, tuple.Item2);
				}

				collection.Add(batch);
			}

			return collection;
		}
	}
}
