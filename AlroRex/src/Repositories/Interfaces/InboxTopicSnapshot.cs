/*
 * Plain data holder for one topic's pending, processing and dead-lettered counts, plus an optional
 * oldest-outstanding age.
 */
namespace AlroRex.Repositories.Interfaces;

using System;

public class InboxTopicSnapshot
{
    public string? Topic { get; set; }
    public int PendingCount { get; set; }
    public int ProcessingCount { get; set; }
    public int DeadLetteredCount { get; set; }
    public TimeSpan? OldestOutstandingAge { get; set; }
}
