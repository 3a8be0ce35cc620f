/*
 * Mutable status record for one queued job: when it was created and finished, its result or error
 * text, and its progress.
 */
using System;

namespace AlroRex.Jobs
{
    public class JobInfo
    {
        public Guid Id { get; set; }

        public JobStatus Status { get; set; }

        public DateTime CreatedAt { get; set; }

        public DateTime? CompletedAt { get; set; }

        public object Result { get; set; }

        public string Error { get; set; }

        // Progress percent 0-100
        public int ProgressPercent { get; set; }
    }
}
