// Stand-in written for this project for the WSUS administration API (Microsoft.UpdateServices.Administration):
// the update types that the callers name. Not the vendor's code.
using System;
using System.Collections.Generic;

namespace Microsoft.UpdateServices.Administration
{
    public partial interface IUpdate
    {
        IList<Uri> AdditionalInformationUrls { get; }

        PublicationState PublicationState { get; }

        UpdateState State { get; }

        MsrcSeverity MsrcSeverity { get; }

        string UpdateClassificationTitle { get; }

        void ExportPackageMetadata(string path);
    }

    public partial class UpdateRevisionId
    {
        public UpdateRevisionId(Guid updateId)
        {
            UpdateId = updateId;
        }

        public Guid UpdateId { get; }
    }

    public enum PublicationState
    {
        Published,
        Expired
    }

    public enum UpdateState
    {
        None,
        Active,
        Declined,
        DeclinedInAllUpstreamServers,
        Expired,
        Obsolete,
        ObsoleteInAllUpstreamServers,
        UnknownToAllUpstreamServers
    }

    public enum MsrcSeverity
    {
        Unspecified,
        Low,
        Moderate,
        Important,
        Critical
    }

    public enum UpdateCategoryType
    {
        Product,
        Company
    }

    public enum CatalogSource
    {
    }
}
