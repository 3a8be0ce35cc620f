/*
 * Carries data for one update in plain settable properties; SupersededPackageIds and ContentPaths
 * start as empty lists, while CveIds and the other reference properties start as null.
 */
using System;
using System.Collections.Generic;
using TordeNia.Dtos;

namespace TordeNia.Wsus
{
    public class WsusUpdateSdpData
    {
        public string Vendor { get; set; }
        public PackageApplicabilityDto ApplicabilityRules { get; set; }
        public string SupportUrl { get; set; }
        public List<Guid> SupersededPackageIds { get; set; } = new List<Guid>();
        public List<string> CveIds { get; set; }
        public List<string> ContentPaths { get; set; } = new List<string>();
        public string CommandLine { get; set; }
        public string FileName { get; set; }
        public string Digest { get; set; }
    }
}
