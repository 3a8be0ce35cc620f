namespace AlroRex.ConfigApi.DTOs
{
    using System.Collections.Generic;

    /// <summary>
    /// Wire body for reporting an opened usage session, carrying the
    /// identity of the user and machine plus UI and OS details.
    /// </summary>
    public class UsageSessionOpenedRequest
    {
        /// <summary>
        /// Describes how the UI was opened: from a remote machine, and whether read-only.
        /// </summary>
        public bool OpenedRemotely { get; set; }

        public bool ReadOnly { get; set; }

        public string UserName { get; set; }

        public string MachineName { get; set; }

        public string UiVersion { get; set; }

        public string OsVersion { get; set; }

        public string OsName { get; set; }

        /// <summary>
        /// Connected patch server endpoints.
        /// </summary>
        public List<string> ConnectedServers { get; set; }

        /// <summary>
        /// Correlation id shared with other usage reports from the same session.
        /// </summary>
        public string CorrelationId { get; set; }
    }
}
