/*
 * Runs a WQL query and maps its result rows in parallel into an unordered collection. A worker
 * task enumerates the query and passes each row to a callback, which writes it into an unbounded
 * channel on a thread-pool task. A fixed set of consumer tasks drains the channel, maps each row
 * and keeps the non-null results. The channel closes once enumeration has finished and no row
 * writes are pending, or at once on error or timeout. The method returns after every consumer has
 * stopped.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using Microsoft.ConfigurationManagement.ManagementProvider;
using Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine;
using velveren.Logger;
using velveren.Logger.Extensions;
using velveren.usage.common;
using Polly;
using Polly.Retry;
using AlroRex.Repositories.Interfaces;

namespace AlroRex.Repositories {
    public partial class SmsProviderConfigMgrRepository : ISmsProviderRepository {

        public async Task<IEnumerable<T>> QueryAsync<T>(string query, Func<WqlResultObject, T> map, bool disposeOfResult = false, int maxQueryThreads = -1, TimeSpan? timeout = null) where T : class {
            var channel = Channel.CreateUnbounded<WqlResultObject>(new UnboundedChannelOptions {
                SingleWriter = false,
                SingleReader = false,
                AllowSynchronousContinuations = false
            });
            // completedFlag marks a clean end of enumeration, and inFlight counts row writes that
            // are queued but not yet done; TryFinish closes the channel only when both allow it.
            var completedFlag = 0;
            var inFlight = 0;
            EventHandler<QueryProcessorObjectEventArgs> objectReady = (sender, e) => {
                Interlocked.Increment(ref inFlight);
                _ = Task.Run(() => {
                    try {
                        if (e.ResultObject is WqlResultObject row)
                            channel.Writer.TryWrite(row);
                    } finally {
                        // The final pending write and the completion event each call TryFinish
                        // after updating their own state, so whichever of them comes last closes
                        // the channel.
                        if (Interlocked.Decrement(ref inFlight) == 0)
                            TryFinish();
                    }
                });
            };
            RunWorkerCompletedEventHandler enumerationComplete = new RunWorkerCompletedEventHandler((sender, e) => {
                if (e.Error != null) {
                    // Completing the writer with the fault makes the consumers' WaitToReadAsync
                    // throw it once buffered rows are drained, so the returned task faults.
                    Fail(e.Error);
                }
                else if (e.Cancelled) {
                    _logger.LogWarning("Query was cancelled: " + query);
                    // The writer closes at once here, so any TryWrite that runs after this returns
                    // false and that row is not collected.
                    channel.Writer.TryComplete();
                }
                else {
                    Volatile.Write(ref completedFlag, 1);
                    TryFinish();
                }
            });
            var bag = new ConcurrentBag<T>();
            // A non-positive maxQueryThreads falls back to one consumer per processor; for
            // example, -1 on an eight-core machine gives eight consumers.
            var consumerCount = maxQueryThreads > 0 ? maxQueryThreads : Environment.ProcessorCount;
            var consumers = Enumerable.Range(0, consumerCount).Select(_ => Task.Run(async () => {
                while (await channel.Reader.WaitToReadAsync())
                while (channel.Reader.TryRead(out var r)) {
                    try {
                        var v = map(r);
                        if (v != null) {
                            bag.Add(v);
                        }
                    }
                    catch (Exception ex) {
                        // A failed mapping is logged and skipped, so one bad row does not stop its
                        // consumer.
                        _logger.LogException("while mapping WMI result", ex);
                    }
                    finally {
                        // The row is disposed whether the mapping succeeded, threw or returned
                        // null.
                        if (disposeOfResult)
                            r.Dispose();
                    }
                }
            })).ToArray();

            // The query runs on a worker task: each row goes to objectReady, and the end of the
            // enumeration, its error or the timeout, whichever comes first, to enumerationComplete.
            var ended = 0;
            if (timeout.HasValue)
                _ = Task.Delay(timeout.Value).ContinueWith(_ => {
                    // Exchanging ended lets only the first of the timeout and the end of
                    // enumeration raise the completion event, and the timeout reports itself as a
                    // cancellation.
                    if (Interlocked.Exchange(ref ended, 1) == 0)
                        enumerationComplete(this, new RunWorkerCompletedEventArgs(null, null, true));
                });
            _ = Task.Run(() => {
                Exception error = null;
                try {
                    foreach (IResultObject row in ExecuteQuery(query)) {
                        // Stops feeding rows once the timeout has claimed the end.
                        if (Volatile.Read(ref ended) != 0) break;
                        objectReady(this, new QueryProcessorObjectEventArgs(row));
                    }
                }
                catch (Exception ex) {
                    error = ex;
                }
                if (Interlocked.Exchange(ref ended, 1) == 0)
                    enumerationComplete(this, new RunWorkerCompletedEventArgs(null, error, false));
            });

            // The bag has no defined order, so the results do not keep the query's row order.
            await Task.WhenAll(consumers);
            return bag;

            void Fail(Exception fault) {
                channel.Writer.TryComplete(fault);
            }

            void TryFinish() {
                if (Volatile.Read(ref completedFlag) == 0) return;
                if (Volatile.Read(ref inFlight) != 0) return;

                channel.Writer.TryComplete();
            }
        }
    }
}
