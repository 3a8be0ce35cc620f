using System;

namespace AlroRex.Repositories.Interfaces
{
	/// <summary>
	/// Aggregate counters and age for one topic's currently outstanding rows.
	/// </summary>
	public class InboxTopicSnapshot
	{
		public string Topic { get; set; }
		public int PendingCount { get; set; }
		public int ProcessingCount { get; set; }
		public int DeadLetteredCount { get; set; }
		/// <summary>
		/// Null when the topic has no outstanding rows.
		/// </summary>
		public TimeSpan? OldestOutstandingAge { get; set; }
	}
}
