/*
 * Runs an async callback over every item by splitting the source into maxDoP partitions whose
 * loops run concurrently; the returned task ends when all loops finish.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace TorriLor
{
    public static class ParallelExtension
    {
        public static Task ParallelForEachAsync<T>(this IEnumerable<T> source, Func<T, Task> funcBody, int maxDoP = 4)
        {
            return Task.WhenAll(
                        from partition in Partitioner.Create(source).GetPartitions(maxDoP).AsParallel()
                        select new Func<Task>(async delegate
                        {
                            // Each partition awaits its items one at a time, which caps
                            // concurrency at maxDoP.
                            using (partition)
                                while (partition.MoveNext())
                                    await funcBody(partition.Current);
                        })());

        }
    }
}
