/*
 * Carries the id of an accepted background job and a snapshot of a job's status, creation time and
 * progress percentage.
 */
using Newtonsoft.Json;
using AlroRex.Jobs;
using System;

namespace AlroRex.ConfigApi.DTOs
{
    public class JobAcceptedDto
    {
        public JobAcceptedDto()
        {
        }

        public JobAcceptedDto(Guid jobId)
        {
            JobId = jobId;
        }

        /// <summary>
        /// The attribute fixes the JSON property name as jobId.
        /// </summary>
        [JsonProperty("jobId")]
        public Guid JobId { get; set; }
    }

    public class JobProgressDto
    {
        public Guid Id { get; set; }
        public JobStatus Status { get; set; }
        public DateTime CreatedAt { get; set; }
        public int ProgressPercent { get; set; }
    }
}
