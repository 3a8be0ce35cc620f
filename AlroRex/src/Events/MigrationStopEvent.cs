/*
 * Event payload classes for migration control. MigrationStopEvent carries no data. The other three
 * share one shape: a publisher connection id, a correlation id, an event time and an EventName
 * constant.
 */
using System;

namespace AlroRex.Events
{
    /// <summary>
    /// Carries no data; its type alone is the signal.
    /// </summary>
    public class MigrationStopEvent
    {
    }

    public class ResyncMigrationEvent
    {
        public const string EventName = "SyncTriggered";
        public string PublisherConnectionId { get;set; }
        public Guid CorrelationId { get;set; }
        public DateTime EventTime { get;set; }
    }

    public class AppsFullResyncEvent
    {
        public const string EventName = "AppsFullResync";
        public string PublisherConnectionId { get;set; }
        public Guid CorrelationId { get;set; }
        public DateTime EventTime { get;set; }
    }
    
    public class EnableMigrationEvent
    {
        public const string EventName = "EnableMigration";
        public string PublisherConnectionId { get;set; }
        public Guid CorrelationId { get;set; }
        public DateTime EventTime { get;set; }
    }
}
