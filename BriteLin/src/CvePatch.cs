using Microsoft.UpdateServices.Administration;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace BriteLin
{
    /// <summary>
    ///     Represent a patch with a valid CVE ID. The CVE ID has been found in the WSUS server or
    ///     in the XML cvatalog.
    /// </summary>
    public class CvePatch : INotifyPropertyChanged
    {
        private bool _isSelected;

        /// <summary>
        ///     Gets the Common Vulnerability and Exposures ID which match this patch.
        /// </summary>
        public string CveID { get; } = string.Empty;

        /// <summary>
        ///     Determine if the patch is available in the WSUS server or in the XML catalog.
        /// </summary>
        public PatchStatus Status { get; } = PatchStatus.Unavailable;
        
        /// <summary>
        /// Gets or sets the name of the vendor for which we should import this package.
        /// </summary>
        public string VendorName { get; set; } = "Unknown";

        /// <summary>
        /// Gets or sets the name of the product for which to import this package.
        /// </summary>
        public string ProductName { get; set; } = "Unknown";

        /// <summary>
        ///     Gets or sets the title of the Security Update.
        /// </summary>
        public string Title { get; set; } = "Unknown";

        /// <summary>
        ///     Gets the source of this patch.
        /// </summary>
        internal PatchSource Source { get; }
        /// <summary>
        ///     Determine if this patch is selected.
        /// </summary>
        public bool IsSelected 
        { 
            get { return (_isSelected); }  
            set
            {
                // PropertyChanged is raised only on an actual change, so selecting
                // already-selected rows triggers no refresh.
                if(value != _isSelected)
                {
                    _isSelected = value;
                    OnPropertyChanged("IsSelected");
                }
            }
        }

        /// <summary>
        ///     Gets the <see cref="SoftwareDistributionPackage"/> of this patch.
        /// </summary>
        internal SoftwareDistributionPackage SDP { get; }

        /// <summary>
        ///     Gets or set the Product ID in the settings.
        /// </summary>
        public Guid ProductId { get; set; }

        /// <summary>
        ///     Gets or sets the Vendor ID in the settings.
        /// </summary>
        public Guid VendorId { get; set; }

        /// <summary>
        ///     This constructor is for unkown patches.
        /// </summary>
        /// <param name="cveId"></param>
        internal CvePatch(string cveId)
        {
            // Unknown patches have no package: SDP stays null, and Title, VendorName and
            // ProductName stay "Unknown". Code reading SDP must check Source first.
            CveID = cveId;
            Source = PatchSource.None;
            Status = PatchStatus.Unavailable;
        }

        /// <summary>
        ///     This constructor is for patches which were found in the XML catalog or in the WSUS server.
        /// </summary>
        internal CvePatch(string cveId, SoftwareDistributionPackage sdp, PatchSource source)
        {
            CveID = cveId;
            Source = source;
            SDP = sdp;

            // Names come from the package first and may be replaced later by
            // ResolveVendorAndProduct. Only the first product name is kept. An empty ProductNames
            // throws here, and the caught exception in GetPatches turns that into a skipped
            // package.
            Title = sdp.Title;
            VendorName = sdp.VendorName;
            ProductName = sdp.ProductNames[0];

            // Any other source leaves Status at its Unavailable default.
            switch (source)
            {
                case PatchSource.Wsus:
                    Status = PatchStatus.Published;
                    break;
                case PatchSource.Catalog:
                    Status = PatchStatus.Available;
                    break;
            }
        }

        #region INotifyPropertyChanged Members

        /// <summary>
        ///     Handle the PropertyChanged event.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Create the OnPropertyChanged method to raise the event
        /// </summary>
        /// <param name="propertyName"></param>
        protected void OnPropertyChanged(string propertyName)
        {
            // The handler is copied first so a subscriber removed between the check and the call
            // cannot cause a null invocation.
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        #endregion

        /// <summary>
        ///     Represent the source of this patch.
        /// </summary>
        public enum PatchSource
        {
            /// <summary>
            ///     No source.
            /// </summary>
            None = 0,
            /// <summary>
            ///     WSUS
            /// </summary>
            Wsus,
            /// <summary>
            ///     XML Catalog
            /// </summary>
            Catalog
        }

        /// <summary>
        ///     Represent the patch status.
        /// </summary>
        public enum PatchStatus
        {
            /// <summary>
            ///     Available to import.
            /// </summary>
            Available = 0,
            /// <summary>
            ///     Already published in the WSUS server.
            /// </summary>
            Published,
            /// <summary>
            ///     Already superseded in the WSUS server.
            /// </summary>
            Superseded,
            /// <summary>
            ///     Unavailable.
            /// </summary>
            Unavailable
        }
    }
}
