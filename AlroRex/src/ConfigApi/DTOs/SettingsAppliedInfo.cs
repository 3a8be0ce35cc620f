namespace AlroRex.ConfigApi.DTOs
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Per-Save identity payload describing an applied settings change:
    /// the originating session, the user and machine, when it was applied,
    /// the settings revision and the list of changed fields.
    /// </summary>
    public class SettingsAppliedInfo
    {
        /// <summary>
        /// Identifies the session that saved, so listeners can tell their own saves apart from
        /// saves made by others.
        /// </summary>
        public string OriginSessionId { get; set; }
        public string UserName { get; set; }
        public string MachineName { get; set; }
        public DateTime AppliedUtc { get; set; }
        /// <summary>
        /// Settings revision number after this save was applied.
        /// </summary>
        public long Revision { get; set; }
        /// <summary>
        /// Starts empty rather than null, so a save with no recorded changes still serializes as an
        /// empty list.
        /// </summary>
        public List<SettingsFieldChange> Changes { get; set; } = new();
    }
}
