/*
 * Runs an async body over every item, with at most maxDoP bodies in flight at once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Concurrent;

namespace CyraTia
{
	public static class ParallelExtension
	{
		/// <summary>
		/// https://stackoverflow.com/a/11565582
		/// </summary>
		public static Task ParallelForEachAsync<T>(this IEnumerable<T> source, Func<T, Task> funcBody, int maxDoP = 4)
		{
			async Task AwaitPartition(IEnumerator<T> partition)
			{
				using (partition)
				{
					while (partition.MoveNext())
					{
						await funcBody(partition.Current);
					}
				}
			}
			// GetPartitions splits the source into maxDoP enumerators, and each one awaits its
			// items one after another; a throwing body ends its own partition and faults the
			// returned task.
			return Task.WhenAll(
				from partition in Partitioner.Create(source).GetPartitions(maxDoP).AsParallel()
				select AwaitPartition(partition));
		}
	}
}
