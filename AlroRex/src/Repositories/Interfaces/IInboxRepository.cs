/*
 * Declares an inbox of records keyed by topic. Records are accepted, then claimed for a processor
 * instance up to a maximum count, then marked completed, failed with a next attempt time, or
 * dead-lettered. Recovering abandoned records and purging completed ones work from a time cutoff
 * and each return an int.
 */
using TordeNia.Resiliency;
using System;
using System.Collections.Generic;

namespace AlroRex.Repositories.Interfaces
{
    public interface IInboxRepository
    {
        InboxAcceptResult Accept(InboxRecord record);
        List<InboxRecord> ClaimDueRecords(ISet<string> topics, string processorInstanceId, int maxRecords);
        int RecoverAbandonedRecords(DateTime olderThanUtc);
        bool MarkCompleted(string recordId);
        bool MarkFailed(string recordId, string error, DateTime nextAttemptUtc);
        bool MarkDeadLettered(string recordId, string error);
        InboxRecord GetById(string recordId);
        List<InboxRecord> GetOutstanding(string topic);
        List<InboxTopicSnapshot> GetSnapshots();
        int PurgeCompleted(DateTime completedBeforeUtc);
    }
}
