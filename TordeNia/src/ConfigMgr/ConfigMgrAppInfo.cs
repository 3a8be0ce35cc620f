/*
 * Records one application's identity, dates, source folder and version, along with counts of
 * dependent task sequences, deployments, application groups and deployment types, plus the
 * distribution points that hold it. Id is a new GUID for each instance, and AvailableDPs starts
 * empty.
 */
using System;
using System.Collections.Generic;

namespace TordeNia.ConfigMgr {
    public class ConfigMgrAppInfo {
        public Guid Id { get; } = Guid.NewGuid();
        public DateTime CreatedDate { get; set; }
        public DateTime ModifiedDate { get; set; }
        public string PackageId { get; set; }
        public string ModelName { get; set; }
        public string SourceFolder { get; set; }
        public string SoftwareVersion { get; set; }
        public Guid UpdateId { get; set; }
        public int NumberOfDependentTaskSequences { get; set; }
        public int NumberOfDeployments { get; set; }
        public int NumberOfApplicationGroups { get; set; }
        public int NumberOfDependentDTs { get; set; }
        public List<string> AvailableDPs { get; set; } = new List<string>();
    }
}
