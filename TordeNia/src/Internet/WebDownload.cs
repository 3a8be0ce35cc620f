using TordeNia.Internet;
using System;

namespace TordeNia.Internet
{
	public class WebDownload : IEquatable<WebDownload>
    {
        public enum HttpProtocol
        {
            Http,
            Https,
            Other
        }

        public enum DownloadTarget
        {
            Binary,
            Icon
        }

        public WebDownload(string vendorName, string productName, Uri downloadUri, DownloadTarget target)
        {
            this.VendorName = vendorName;
            this.ProductName = productName;
            this.DomainName = GetDomainName(downloadUri);
            this.Protocol = GetHttpProtocol(downloadUri);
            this.Target = target;
        }

        public string DomainName { get; private set; }

        /// <summary>
        /// Gives the default port text for the scheme: Http yields "80", Https "443", and anything
        /// else the word "Other" rather than a number.
        /// </summary>
        public string Port
        {
            get
            {
                switch (this.Protocol)
                {
                    case HttpProtocol.Http:
                        {
                            return "80";
                        }

                    case HttpProtocol.Https:
                        {
                            return "443";
                        }

                    default:
                        {
                            return "Other";
                        }
                }
            }
        }

        public string ProductName { get; set; }
        public HttpProtocol Protocol { get; private set; }
        public DownloadTarget Target { get; private set; }
        public string VendorName { get; private set; }


        public static string GetDomainName(Uri downloadUri)
        {
            string domainName = downloadUri.Host;

            // remove www. from top level website descriptors
            if (domainName.StartsWith("www.", StringComparison.InvariantCultureIgnoreCase))
            {
                domainName = domainName.Substring("www.".Length);
            }

            return domainName;
        }

        /// <summary>
        /// Compares the scheme case-insensitively; any other scheme, or an exception while reading
        /// it, as for a relative or null Uri, yields Other.
        /// </summary>
        public static HttpProtocol GetHttpProtocol(Uri downloadUri)
        {
            try
            {
                string scheme = downloadUri.Scheme;

                if (string.Compare(scheme, "http", true) == 0)
                {
                    return HttpProtocol.Http;
                }
                else if (string.Compare(scheme, "https", true) == 0)
                {
                    return HttpProtocol.Https;
                }
            }
            catch 
            { }

            return HttpProtocol.Other;
        }

        /// <summary>
        /// Starts at 200 until set, as UpdateHttpStatus does; it takes no part in equality.
        /// </summary>
        public int LastHttpStatusCode { get; set; } = 200;

        internal bool IsLocalContent()
        {
            // A prefix test, so any host beginning with localhost counts as local.
            return (this.DomainName.StartsWith("localhost", StringComparison.InvariantCultureIgnoreCase));
        }

        

        #region IEquatable
        public bool Equals(WebDownload other)
        {
            if (other == null)
                return false;

            // Two entries for the same host still differ if their vendor, product or target
            // differs.
            return ((string.Compare(VendorName, other.VendorName, true) == 0) 
                && (string.Compare(ProductName, other.ProductName, true) == 0) 
                && (string.Compare(DomainName, other.DomainName, true) == 0) 
                && (Protocol == other.Protocol) 
                && (Target == other.Target));
        }

        public override bool Equals(object obj)
        {
            return obj is WebDownload ? Equals((WebDownload)obj) : false;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public override string ToString()
        {
            // For example an Https entry for rallatix.com not yet updated prints "Https
            // rallatix.com 200".
            return $"{this.Protocol} {this.DomainName} {this.LastHttpStatusCode}";
        }
        #endregion
    }
}
